Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
Imports Xunit

''' <summary>eBOOK/DataLayer/DefaultBooks: the default books of the System database, written through the book engine.</summary>
<Collection("StandIn")>
Public Class DefaultBooksTests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    ' J98
    <Fact>
    Public Sub Country_InsertsReadsUpdatesAndFindsCountriesThroughItsBookId()
        Dim spainId As Integer = New Country With {.Name04 = "España", .Abbreviation04 = "ES"}.Insert()
        Dim franceId As Integer = New Country With {.Name04 = "Francia", .Abbreviation04 = "FR"}.Insert()

        Dim read As New Country(spainId)
        Assert.Equal({"España", "ES"}, {read.Name04, read.Abbreviation04})
        read.Name04 = "Reino de España"
        Assert.Equal(1, read.Update())
        Assert.Equal("Reino de España", New Country(spainId).Name04)
        Assert.Equal(franceId, Assert.Single(Country.FindBy(New Country With {.Abbreviation04 = "FR"})).Id)
        Assert.Equal(CInt(ModEnums.DefaultBooks.eCountry), New CLS_Conf_Bloq().GetBookId(Country.BookName))
        Assert.Null(Country.FindBy(New Country))
        Assert.Null(Country.FindBy(Nothing))
    End Sub

    ' J103
    <Fact>
    Public Sub State_InsertsReadsUpdatesAndListsTheStatesOfACountry()
        Dim jaliscoId As Integer = New State With {.Name05 = "Jalisco", .Abbreviation05 = "JAL", .CountryId05 = 52}.Insert()
        Dim sonoraId As Integer = New State With {.Name05 = "Sonora", .Abbreviation05 = "SON", .CountryId05 = 52}.Insert()

        Dim read As New State(jaliscoId)
        Assert.Equal({"Jalisco", "JAL"}, {read.Name05, read.Abbreviation05})
        Assert.Equal(52, read.CountryId05)
        read.Name05 = "Estado de Jalisco"
        Assert.Equal(1, read.Update())
        Assert.Equal({jaliscoId, sonoraId}, State.FindBy(New State With {.CountryId05 = 52}).Select(Function(s) s.Id).ToArray())
        Assert.Equal({"Estado de Jalisco", "Sonora"}, State.GetSimpleHelpTable(52).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(State.NameField))).OrderBy(Function(n) n).ToArray())
        Assert.Null(State.FindBy(Nothing))
    End Sub

    ' J97
    <Fact>
    Public Sub Sucursal_InsertsReadsUpdatesAndFindsBranches()
        Dim centroId As Integer = New Sucursal With {.Nombre = "Centro", .Calle = "Juárez", .CP = 44100, .IdEstado = 14, .Telefono = "3312"}.Insert()
        Dim norteId As Integer = New Sucursal With {.Nombre = "Norte", .Calle = "Av. Patria", .CP = 45150, .IdEstado = 14}.Insert()

        Dim read As New Sucursal(centroId)
        Assert.Equal({"Centro", "Juárez", "3312"}, {read.Nombre, read.Calle, read.Telefono})
        Assert.Equal({44100, 14}, {read.CP, read.IdEstado})
        read.Calle = "Juárez 100"
        Assert.Equal(1, read.Update())
        Assert.Equal(14, New Sucursal(centroId).IdEstado)
        Assert.Equal(norteId, Assert.Single(Sucursal.FindBy(New Sucursal With {.Nombre = "Nor"})).Id)
        Assert.Equal(2, Sucursal.FindBy(New Sucursal With {.IdEstado = 14}).Count)
        Assert.Throws(Of Exception)(Function() New Sucursal(norteId + 100))
    End Sub

    ' J88
    <Fact>
    Public Sub Visit_InsertsVisitsAndFindsThemByUserAndAddress()
        Dim firstId As Integer = New Visit With {.UserId07 = 7, .IpAddress07 = "10.0.0.1"}.Insert()
        Dim secondId As Integer = New Visit With {.UserId07 = 8, .IpAddress07 = "10.0.0.2"}.Insert()

        Dim found As Visit = Assert.Single(Visit.FindBy(New Visit With {.UserId07 = 8}))
        Assert.Equal(secondId, found.Id)
        Assert.Equal("10.0.0.2", found.IpAddress07)
        Dim byAddress As Visit = Assert.Single(Visit.FindBy(New Visit With {.IpAddress07 = "10.0.0.1"}))
        Assert.Equal({firstId, 7}, {byAddress.Id, byAddress.UserId07})
        Assert.Throws(Of Exception)(Function() Visit.FindBy(Nothing))
    End Sub

    ' J102
    <Fact>
    Public Sub Client_InsertsReadsUpdatesChecksAndSearchesClients()
        Dim stateId As Integer = New State With {.Name05 = "Colima", .Abbreviation05 = "COL", .CountryId05 = 1}.Insert()
        Dim dal As New CLS_ClientDAL()
        Dim obrienId As Integer = dal.Insert(New CLS_ClientInfo With {.Clave = "C01", .RFC = "OBR010101AAA", .RazonSocial = "O'Brien y Asociados", .NombreComercial = "O'Brien", .IsActive = True, .IdEstado = stateId, .CodigoPostal = "28000"})
        Dim betaId As Integer = dal.Insert(New CLS_ClientInfo With {.Clave = "C02", .RFC = "BET020202BBB", .RazonSocial = "Beta SA", .NombreComercial = "Beta", .IsActive = True})

        Dim read As CLS_ClientInfo = dal.GetClient(CLng(obrienId))
        Assert.Equal({"C01", "O'Brien y Asociados", "O'Brien", "28000"}, {read.Clave, read.RazonSocial, read.NombreComercial, read.CodigoPostal})
        Assert.True(read.IsActive)
        read.Web = "obrien.mx"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("obrien.mx", dal.GetClient("OBR010101AAA").Web)
        Assert.True(dal.ClientExists("BET020202BBB"))
        Assert.False(dal.ClientExists("NOEXISTE"))
        Assert.Equal(betaId, Assert.Single(dal.FindBy(New CLS_ClientInfo With {.Clave = "C02"})).Id)
        Assert.Equal("O'Brien y Asociados", CStr(Assert.Single(dal.GetClientsByClave("C01").Rows.Cast(Of DataRow))("razon_social")))

        Dim found As DataRow = Assert.Single(dal.GetSimpleSearchTable("Brien", "", "", 0, 0, 0, 0, "", 0, 0, "", 0).Rows.Cast(Of DataRow))
        Assert.Equal({CStr(obrienId), "C01", "Colima"}, {CStr(found("Id")), CStr(found("Clave")), CStr(found("State"))})
        Assert.Equal(betaId, CInt(Assert.Single(dal.GetSimpleSearchTable("", "BET", "", 0, 0, 0, 0, "", 0, 0, "", 0).Rows.Cast(Of DataRow))("Id")))

        Dim tree As DataTable = dal.GetSimpleTreeReport()
        Assert.Equal("Colima", CStr(tree.Rows.Cast(Of DataRow).Single(Function(r) CInt(r("Id")) = obrienId)("Pais")))
        Dim betaRow As DataRow = tree.Rows.Cast(Of DataRow).Single(Function(r) CInt(r("Id")) = betaId)
        betaRow("EmpresaPadre") = obrienId
        Assert.True(dal.UpdateClientTree({betaRow}))
        Assert.Equal(obrienId, dal.GetClient(CLng(betaId)).EmpresaPadre)
        Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
    End Sub

    ' J91
    <Fact>
    Public Sub Trabajador_InsertsReadsUpdatesAndSearchesWorkers()
        Dim stateId As Integer = New State With {.Name05 = "Durango", .Abbreviation05 = "DGO", .CountryId05 = 1}.Insert()
        Dim dal As New CLS_TrabajadorDAL()
        Dim anaId As Integer = dal.Insert(New CLS_ClientInfo With {.Clave = "T01", .RFC = "ONA800101", .NombreComercial = "Ana O'Neil", .IsActive = True, .IdEstado = stateId})
        Dim luisId As Integer = dal.Insert(New CLS_ClientInfo With {.Clave = "T02", .RFC = "GOL810202", .NombreComercial = "Luis Gómez", .IsActive = True})

        Dim read As CLS_ClientInfo = dal.GetTrabajador(anaId)
        Assert.Equal({"T01", "Ana O'Neil"}, {read.Clave, read.NombreComercial})
        Assert.Equal(stateId, read.IdEstado)
        read.Email = "ana@correo"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("ana@correo", dal.GetTrabajador(anaId).Email)
        Assert.Equal(luisId, Assert.Single(dal.FindBy(New CLS_ClientInfo With {.RFC = "GOL810202"})).Id)
        Assert.Equal({"T01", "T02"}, dal.GetClientsByClave("T0").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Clave"))).ToArray())

        Dim found As DataRow = Assert.Single(dal.GetSimpleSearchTable("O'Neil", "", "", 0, 0, 0, 0, "", 0, 0, "", 0).Rows.Cast(Of DataRow))
        Assert.Equal({CStr(anaId), "Durango"}, {CStr(found("Id")), CStr(found("Estado"))})
        Assert.Equal(luisId, CInt(Assert.Single(dal.GetSimpleSearchTable("", "", "T02", 0, 0, 0, 0, "", 0, 0, "", 0).Rows.Cast(Of DataRow))("Id")))
        Assert.Equal("Durango", CStr(dal.GetSimpleTreeReport().Rows.Cast(Of DataRow).Single(Function(r) CInt(r("Code")) = anaId)("Estado")))
        Assert.Throws(Of Exception)(Function() dal.GetTrabajador(luisId + 100))
    End Sub

    ' J96
    <Fact>
    Public Sub Employee_InsertsReadsUpdatesAndChecksEmployees()
        Dim dal As New CLS_EmployeeDAL()
        Dim anaId As Integer = dal.Insert(New CLS_EmployeeInfo With {.RFC = "PEGA800101", .Nombre = "Ana Pérez", .NumEmpleado = "E01", .FechaInicioRelLaboral = #3/15/2020#, .SalarioBaseCotApor = 512.5D, .EstatusMigracionEspirit = True})
        Dim luisId As Integer = dal.Insert(New CLS_EmployeeInfo With {.RFC = "GOLU810202", .Nombre = "Luis Gómez", .NumEmpleado = "E02", .FechaInicioRelLaboral = #7/1/2021#})

        Dim read As CLS_EmployeeInfo = dal.GetEmployee(CLng(anaId))
        Assert.Equal({"PEGA800101", "Ana Pérez"}, {read.RFC, read.Nombre})
        Assert.Equal(#3/15/2020#, read.FechaInicioRelLaboral)
        Assert.Equal(512.5D, read.SalarioBaseCotApor)
        Assert.True(read.EstatusMigracionEspirit)
        read.Puesto = "Gerente"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("Gerente", dal.GetEmployeeByNumEmpleado("E01").Puesto)
        Assert.Equal(#7/1/2021#, dal.GetEmployee(CLng(luisId)).FechaInicioRelLaboral)
        Assert.True(dal.EmployeeExists("GOLU810202"))
        Assert.False(dal.EmployeeExists("NOEXISTE"))
        Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
    End Sub

    ' J90
    <Fact>
    Public Sub EndUserEmployee_InsertsReadsByIdAndLoginUpdatesAndReports()
        Dim countryId As Integer = New Country With {.Name04 = "México", .Abbreviation04 = "MX"}.Insert()
        Dim stateId As Integer = New State With {.Name05 = "Nuevo León", .Abbreviation05 = "NL", .CountryId05 = countryId}.Insert()
        eBOOK.DataLayer.Functions.InsertinBook(CLS_EndUserCompanyDAL.BookName, New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("ClientId", 31, ModEnums.FieldType.Numero), New CLS_FieldValues("CompanyName", "Grupo O'Hara", ModEnums.FieldType.Texto)})
        Dim dal As New CLS_EndUserEmployeeDAL()
        Dim anaId As Integer = dal.Insert(New CLS_EmployeeUserInfo With {.UserName = "ana", .Password = "x1", .Name = "Ana", .ClientId = 31, .StateId = stateId, .PostCode = "06600", .IsActive = True})
        Dim luisId As Integer = dal.Insert(New CLS_EmployeeUserInfo With {.UserName = "luis", .Password = "x2", .Name = "Luis", .ClientId = 31, .StateId = stateId})

        Dim read As CLS_EmployeeUserInfo = dal.GetContactInfo(anaId)
        Assert.Equal({"ana", "Ana", "06600"}, {read.UserName, read.Name, read.PostCode})
        Assert.True(read.IsActive)
        Assert.Equal(luisId, dal.GetContactInfo("luis").Id)
        read.PostCode = "06700"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("06700", dal.GetContactInfo("ana", "x1").PostCode)

        Dim report As DataTable = dal.GetReport("", "", "O'Hara")
        Assert.Equal({"Ana", "Luis"}, report.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal({"Grupo O'Hara", "Nuevo León", "México"}, {CStr(report.Rows(0)("CompanyName")), CStr(report.Rows(0)("StateName")), CStr(report.Rows(0)("CountryName"))})
        Assert.Throws(Of Exception)(Function() dal.GetContactInfo(CType(Nothing, DataRow)))
    End Sub


End Class
