Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>eBOOK/DataLayer/DefaultBooks: the default books of the System database, written through the book engine.</summary>
<Collection("StandIn")>
Public Class DefaultBooksTests

    ''' <summary>
    ''' The fixture is kept only to join the collection's shared setup; the tests use the global
    ''' configuration's connection strings directly.
    ''' </summary>
    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    <Fact>
    Public Sub Country_InsertsReadsUpdatesAndFindsCountriesThroughItsBookId()
        ' Insert returns the new record's Id, and the constructor taking an Id loads that record
        ' back from the book.
        Dim spainId As Integer = New Country With {.Name04 = "España", .Abbreviation04 = "ES"}.Insert()
        Dim franceId As Integer = New Country With {.Name04 = "Francia", .Abbreviation04 = "FR"}.Insert()

        Dim read As New Country(spainId)
        Assert.Equal({"España", "ES"}, {read.Name04, read.Abbreviation04})
        read.Name04 = "Reino de España"
        ' Update returns the number of records written, 1 here.
        Assert.Equal(1, read.Update())
        Assert.Equal("Reino de España", New Country(spainId).Name04)
        ' FindBy uses the properties set on the sample as criteria. With only the abbreviation
        ' set, exactly one country matches.
        Assert.Equal(franceId, Assert.Single(Country.FindBy(New Country With {.Abbreviation04 = "FR"})).Id)
        ' The book Id registered for Country.BookName equals the eCountry enum value.
        Assert.Equal(CInt(ModEnums.DefaultBooks.eCountry), New CLS_Conf_Bloq().GetBookId(Country.BookName))
        ' An empty sample and Nothing both make FindBy return Nothing rather than every row or an
        ' empty list.
        Assert.Null(Country.FindBy(New Country))
        Assert.Null(Country.FindBy(Nothing))
    End Sub

    <Fact>
    Public Sub State_InsertsReadsUpdatesAndListsTheStatesOfACountry()
        Dim jaliscoId As Integer = New State With {.Name05 = "Jalisco", .Abbreviation05 = "JAL", .CountryId05 = 52}.Insert()
        Dim sonoraId As Integer = New State With {.Name05 = "Sonora", .Abbreviation05 = "SON", .CountryId05 = 52}.Insert()

        Dim read As New State(jaliscoId)
        Assert.Equal({"Jalisco", "JAL"}, {read.Name05, read.Abbreviation05})
        Assert.Equal(52, read.CountryId05)
        read.Name05 = "Estado de Jalisco"
        Assert.Equal(1, read.Update())
        ' Both states share country 52, so FindBy on that Id returns them in insertion order.
        Assert.Equal({jaliscoId, sonoraId}, State.FindBy(New State With {.CountryId05 = 52}).Select(Function(s) s.Id).ToArray())
        ' GetSimpleHelpTable takes a country Id and lists only that country's states; the other
        ' tests' states under country 1 do not appear. Names are read through State.NameField and
        ' sorted, because row order is not asserted.
        Assert.Equal({"Estado de Jalisco", "Sonora"}, State.GetSimpleHelpTable(52).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(State.NameField))).OrderBy(Function(n) n).ToArray())
        Assert.Null(State.FindBy(Nothing))
    End Sub

    <Fact>
    Public Sub Sucursal_InsertsReadsUpdatesAndFindsBranches()
        ' The second branch omits Telefono, so inserts accept missing optional fields.
        Dim centroId As Integer = New Sucursal With {.Nombre = "Centro", .Calle = "Juárez", .CP = 44100, .IdEstado = 14, .Telefono = "3312"}.Insert()
        Dim norteId As Integer = New Sucursal With {.Nombre = "Norte", .Calle = "Av. Patria", .CP = 45150, .IdEstado = 14}.Insert()

        Dim read As New Sucursal(centroId)
        Assert.Equal({"Centro", "Juárez", "3312"}, {read.Nombre, read.Calle, read.Telefono})
        Assert.Equal({44100, 14}, {read.CP, read.IdEstado})
        read.Calle = "Juárez 100"
        Assert.Equal(1, read.Update())
        ' Only Calle was changed, and IdEstado still reads 14 after the update, so unchanged
        ' fields survive it.
        Assert.Equal(14, New Sucursal(centroId).IdEstado)
        ' FindBy matches the name on part of its text ("Nor"), while IdEstado 14 matches both
        ' branches.
        Assert.Equal(norteId, Assert.Single(Sucursal.FindBy(New Sucursal With {.Nombre = "Nor"})).Id)
        Assert.Equal(2, Sucursal.FindBy(New Sucursal With {.IdEstado = 14}).Count)
        ' An Id with no record makes the constructor throw a plain Exception.
        Assert.Throws(Of Exception)(Function() New Sucursal(norteId + 100))
    End Sub

    <Fact>
    Public Sub Visit_InsertsVisitsAndFindsThemByUserAndAddress()
        Dim firstId As Integer = New Visit With {.UserId07 = 7, .IpAddress07 = "10.0.0.1"}.Insert()
        Dim secondId As Integer = New Visit With {.UserId07 = 8, .IpAddress07 = "10.0.0.2"}.Insert()

        ' FindBy on UserId07 alone, or on IpAddress07 alone, each picks out a single visit.
        Dim found As Visit = Assert.Single(Visit.FindBy(New Visit With {.UserId07 = 8}))
        Assert.Equal(secondId, found.Id)
        Assert.Equal("10.0.0.2", found.IpAddress07)
        Dim byAddress As Visit = Assert.Single(Visit.FindBy(New Visit With {.IpAddress07 = "10.0.0.1"}))
        Assert.Equal({firstId, 7}, {byAddress.Id, byAddress.UserId07})
        ' Unlike Country and State, Visit.FindBy throws on Nothing instead of returning Nothing.
        Assert.Throws(Of Exception)(Function() Visit.FindBy(Nothing))
    End Sub

    <Fact>
    Public Sub Client_InsertsReadsUpdatesChecksAndSearchesClients()
        ' The state is created first so that search results can resolve the first client's
        ' IdEstado to "Colima". The second client has no state.
        Dim stateId As Integer = New State With {.Name05 = "Colima", .Abbreviation05 = "COL", .CountryId05 = 1}.Insert()
        Dim dal As New CLS_ClientDAL()
        ' The names contain an apostrophe to check quoting through insert, read, search and
        ' update.
        Dim obrienId As Integer = dal.Insert(New CLS_ClientInfo With {.Clave = "C01", .RFC = "OBR010101AAA", .RazonSocial = "O'Brien y Asociados", .NombreComercial = "O'Brien", .IsActive = True, .IdEstado = stateId, .CodigoPostal = "28000"})
        Dim betaId As Integer = dal.Insert(New CLS_ClientInfo With {.Clave = "C02", .RFC = "BET020202BBB", .RazonSocial = "Beta SA", .NombreComercial = "Beta", .IsActive = True})

        ' GetClient has a Long overload by Id and a String overload by RFC; ClientExists also
        ' takes an RFC.
        Dim read As CLS_ClientInfo = dal.GetClient(CLng(obrienId))
        Assert.Equal({"C01", "O'Brien y Asociados", "O'Brien", "28000"}, {read.Clave, read.RazonSocial, read.NombreComercial, read.CodigoPostal})
        Assert.True(read.IsActive)
        read.Web = "obrien.mx"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("obrien.mx", dal.GetClient("OBR010101AAA").Web)
        Assert.True(dal.ClientExists("BET020202BBB"))
        Assert.False(dal.ClientExists("NOEXISTE"))
        Assert.Equal(betaId, Assert.Single(dal.FindBy(New CLS_ClientInfo With {.Clave = "C02"})).Id)
        ' GetClientsByClave returns a DataTable whose name column is the lower-case razon_social.
        Assert.Equal("O'Brien y Asociados", CStr(Assert.Single(dal.GetClientsByClave("C01").Rows.Cast(Of DataRow))("razon_social")))

        ' GetSimpleSearchTable takes twelve positional filters. Here the first matches part of a
        ' name ("Brien") and the second part of the RFC ("BET"). With the remaining blanks and
        ' zeros, the match is still found, so those leave their filters off. The State column
        ' carries the state name.
        Dim found As DataRow = Assert.Single(dal.GetSimpleSearchTable("Brien", "", "", 0, 0, 0, 0, "", 0, 0, "", 0).Rows.Cast(Of DataRow))
        Assert.Equal({CStr(obrienId), "C01", "Colima"}, {CStr(found("Id")), CStr(found("Clave")), CStr(found("State"))})
        Assert.Equal(betaId, CInt(Assert.Single(dal.GetSimpleSearchTable("", "BET", "", 0, 0, 0, 0, "", 0, 0, "", 0).Rows.Cast(Of DataRow))("Id")))

        Dim tree As DataTable = dal.GetSimpleTreeReport()
        Assert.Equal("Colima", CStr(tree.Rows.Cast(Of DataRow).Single(Function(r) CInt(r("Id")) = obrienId)("Pais")))
        Dim betaRow As DataRow = tree.Rows.Cast(Of DataRow).Single(Function(r) CInt(r("Id")) = betaId)
        ' Setting EmpresaPadre on a tree-report row and passing that row to UpdateClientTree
        ' stores the parent link, read back as the client's EmpresaPadre.
        betaRow("EmpresaPadre") = obrienId
        Assert.True(dal.UpdateClientTree({betaRow}))
        Assert.Equal(obrienId, dal.GetClient(CLng(betaId)).EmpresaPadre)
        ' Insert(Nothing) throws a plain Exception.
        Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
    End Sub

    <Fact>
    Public Sub Trabajador_InsertsReadsUpdatesAndSearchesWorkers()
        ' Workers are stored through CLS_TrabajadorDAL but use the same CLS_ClientInfo entity as
        ' clients.
        Dim stateId As Integer = New State With {.Name05 = "Durango", .Abbreviation05 = "DGO", .CountryId05 = 1}.Insert()
        Dim dal As New CLS_TrabajadorDAL()
        Dim anaId As Integer = dal.Insert(New CLS_ClientInfo With {.Clave = "T01", .RFC = "ONA800101", .NombreComercial = "Ana O'Neil", .IsActive = True, .IdEstado = stateId})
        Dim luisId As Integer = dal.Insert(New CLS_ClientInfo With {.Clave = "T02", .RFC = "GOL810202", .NombreComercial = "Luis Gómez", .IsActive = True})

        ' GetTrabajador takes an Integer Id, whereas GetClient takes a Long.
        Dim read As CLS_ClientInfo = dal.GetTrabajador(anaId)
        Assert.Equal({"T01", "Ana O'Neil"}, {read.Clave, read.NombreComercial})
        Assert.Equal(stateId, read.IdEstado)
        read.Email = "ana@correo"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("ana@correo", dal.GetTrabajador(anaId).Email)
        Assert.Equal(luisId, Assert.Single(dal.FindBy(New CLS_ClientInfo With {.RFC = "GOL810202"})).Id)
        ' "T0" returns both workers in clave order, so the clave filter matches part of the key.
        Assert.Equal({"T01", "T02"}, dal.GetClientsByClave("T0").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Clave"))).ToArray())

        ' The worker search names its state column Estado, while the client search uses State. The
        ' third filter matches the clave.
        Dim found As DataRow = Assert.Single(dal.GetSimpleSearchTable("O'Neil", "", "", 0, 0, 0, 0, "", 0, 0, "", 0).Rows.Cast(Of DataRow))
        Assert.Equal({CStr(anaId), "Durango"}, {CStr(found("Id")), CStr(found("Estado"))})
        Assert.Equal(luisId, CInt(Assert.Single(dal.GetSimpleSearchTable("", "", "T02", 0, 0, 0, 0, "", 0, 0, "", 0).Rows.Cast(Of DataRow))("Id")))
        ' The worker tree report carries the Id in a column named Code.
        Assert.Equal("Durango", CStr(dal.GetSimpleTreeReport().Rows.Cast(Of DataRow).Single(Function(r) CInt(r("Code")) = anaId)("Estado")))
        Assert.Throws(Of Exception)(Function() dal.GetTrabajador(luisId + 100))
    End Sub

    <Fact>
    Public Sub Employee_InsertsReadsUpdatesAndChecksEmployees()
        Dim dal As New CLS_EmployeeDAL()
        ' The decimal salary and the Boolean flag must read back exactly as inserted. The second
        ' employee sets neither.
        Dim anaId As Integer = dal.Insert(New CLS_EmployeeInfo With {.RFC = "PEGA800101", .Nombre = "Ana Pérez", .NumEmpleado = "E01", .FechaInicioRelLaboral = #3/15/2020#, .SalarioBaseCotApor = 512.5D, .EstatusMigracionEspirit = True})
        Dim luisId As Integer = dal.Insert(New CLS_EmployeeInfo With {.RFC = "GOLU810202", .Nombre = "Luis Gómez", .NumEmpleado = "E02", .FechaInicioRelLaboral = #7/1/2021#})

        Dim read As CLS_EmployeeInfo = dal.GetEmployee(CLng(anaId))
        Assert.Equal({"PEGA800101", "Ana Pérez"}, {read.RFC, read.Nombre})
        Assert.Equal(#3/15/2020#, read.FechaInicioRelLaboral)
        Assert.Equal(512.5D, read.SalarioBaseCotApor)
        Assert.True(read.EstatusMigracionEspirit)
        read.Puesto = "Gerente"
        Assert.Equal(1, dal.Update(read))
        ' GetEmployeeByNumEmpleado finds the record by employee number, while EmployeeExists
        ' checks by RFC.
        Assert.Equal("Gerente", dal.GetEmployeeByNumEmpleado("E01").Puesto)
        Assert.Equal(#7/1/2021#, dal.GetEmployee(CLng(luisId)).FechaInicioRelLaboral)
        Assert.True(dal.EmployeeExists("GOLU810202"))
        Assert.False(dal.EmployeeExists("NOEXISTE"))
        Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
    End Sub

    <Fact>
    Public Sub EndUserEmployee_InsertsReadsByIdAndLoginUpdatesAndReports()
        ' A chain of country, state and company is built so that GetReport can join names across
        ' the three books.
        Dim countryId As Integer = New Country With {.Name04 = "México", .Abbreviation04 = "MX"}.Insert()
        Dim stateId As Integer = New State With {.Name05 = "Nuevo León", .Abbreviation05 = "NL", .CountryId05 = countryId}.Insert()
        ' The company is written straight through the generic InsertinBook as name, value and
        ' field-type triples. Its ClientId 31 is what both employees reference.
        eBOOK.DataLayer.Functions.InsertinBook(CLS_EndUserCompanyDAL.BookName, New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("ClientId", 31, ModEnums.FieldType.Numero), New CLS_FieldValues("CompanyName", "Grupo O'Hara", ModEnums.FieldType.Texto)})
        Dim dal As New CLS_EndUserEmployeeDAL()
        Dim anaId As Integer = dal.Insert(New CLS_EmployeeUserInfo With {.UserName = "ana", .Password = "x1", .Name = "Ana", .ClientId = 31, .StateId = stateId, .PostCode = "06600", .IsActive = True})
        Dim luisId As Integer = dal.Insert(New CLS_EmployeeUserInfo With {.UserName = "luis", .Password = "x2", .Name = "Luis", .ClientId = 31, .StateId = stateId})

        Dim read As CLS_EmployeeUserInfo = dal.GetContactInfo(anaId)
        Assert.Equal({"ana", "Ana", "06600"}, {read.UserName, read.Name, read.PostCode})
        Assert.True(read.IsActive)
        ' GetContactInfo has overloads by Id, by user name, and by user name with password; the
        ' last one checks the stored password.
        Assert.Equal(luisId, dal.GetContactInfo("luis").Id)
        read.PostCode = "06700"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("06700", dal.GetContactInfo("ana", "x1").PostCode)

        ' The third argument filters on part of the company name. Rows come back ordered by Name,
        ' with company, state and country names joined in.
        Dim report As DataTable = dal.GetReport("", "", "O'Hara")
        Assert.Equal({"Ana", "Luis"}, report.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal({"Grupo O'Hara", "Nuevo León", "México"}, {CStr(report.Rows(0)("CompanyName")), CStr(report.Rows(0)("StateName")), CStr(report.Rows(0)("CountryName"))})
        ' The DataRow overload throws on Nothing.
        Assert.Throws(Of Exception)(Function() dal.GetContactInfo(CType(Nothing, DataRow)))
    End Sub


End Class

''' <summary>DefaultBooks: products, categories, company profile, chart of accounts, journal entries.</summary>
<Collection("StandIn")>
Public Class DefaultBooksIITests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    ''' <summary>
    ''' Runs a scalar against the System database that holds the default books.
    ''' </summary>
    Private Shared Function Scalar(ByVal Sql As String) As Object
        Return DataAccess.SqlHelper.ExecuteScalar(Sql, [GLOBAL].CONFIG.SystemConnectionString)
    End Function

    <Fact>
    Public Sub Product_InsertsReadsUpdatesAndFindsProductsByCode()
        Dim dao As New CLS_ProductDAO()
        ' Two inserts in a row yield consecutive Ids, firstId and firstId + 1.
        Dim firstId As Integer = dao.Insert(New CLS_ProductInfo With {.Name = "Cafe", .Code = "P-01", .CategoryId = 7, .Price = 12.5D, .Tax = 16D, .AfectaExistencia = 1, .Descuento = 2.5D, .ValidaCtaContable = True})
        Dim secondId As Integer = dao.Insert(New CLS_ProductInfo With {.Name = "Te O'Hara", .Code = "P-02", .CategoryId = 7, .Price = 8D})
        Assert.Equal(firstId + 1, secondId)

        Dim first As CLS_ProductInfo = dao.GetEntityObject(CLng(firstId))
        Assert.Equal({"Cafe", "P-01"}, {first.Name, first.Code})
        Assert.Equal({7, 1}, {first.CategoryId, first.AfectaExistencia})
        Assert.Equal(12.5D, first.Price)
        Assert.Equal(2.5D, first.Descuento)
        Assert.True(first.ValidaCtaContable)
        Dim second As CLS_ProductInfo = dao.GetEntityObject("P-02")
        Assert.Equal(secondId, second.Id)
        Assert.Equal("Te O'Hara", second.Name)

        second.Price = 9.75D
        second.Description = "Negro"
        Assert.Equal(1, dao.Update(second))
        Assert.Equal(9.75D, dao.GetEntityObject(CLng(secondId)).Price)
        ' GetSimpleHelpTable exposes the Id as Clave and the price as costo, so DataTable.Select
        ' filters on Clave.
        Assert.Equal(9.75D, CDec(dao.GetSimpleHelpTable().Select("Clave = " & secondId)(0)("costo")))
        Assert.Equal("Negro", dao.GetEntityObject("P-02").Description)

        ' FindByCodes skips the unknown P-99 and returns the products ordered by code, not in the
        ' requested order.
        Assert.Equal({"P-01", "P-02"}, dao.FindByCodes(New List(Of String) From {"P-02", "P-01", "P-99"}).Select(Function(p) p.Code).ToArray())
        Assert.Equal(secondId, Assert.Single(dao.FindBy(New CLS_ProductInfo With {.CategoryId = 7, .Name = "Te O'Hara"})).Id)
        ' An unknown code makes GetEntityObject return Nothing, while Insert(Nothing) throws.
        Assert.Null(dao.GetEntityObject("P-99"))
        Assert.Throws(Of Exception)(Function() dao.Insert(Nothing))

        ' A purchase detail pointing at the second product is written first. The report still
        ' lists each product once; rows are limited to Id >= firstId because other tests add
        ' products.
        eBOOK.DataLayer.Functions.InsertinBook("ePurchaseDetails", New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues) From {New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Id", secondId, FieldType.Numero)})
        Dim report As DataTable = dao.GetReport()
        Assert.Equal({"Cafe|P-01", "Te O'Hara|P-02"}, report.Rows.Cast(Of DataRow)().Where(Function(r) CInt(r("Id")) >= firstId).Select(Function(r) r("NAME") & "|" & r("CODE")).ToArray())
    End Sub

    <Fact>
    Public Sub ProductCategory_InsertsReadsUpdatesAndDeletesCategories_AlsoByBookId()
        Dim dao As New CLS_ProductCategoryDAO()
        ' Insert, Update and Delete each have an overload that takes the book Id explicitly. Both
        ' forms write the same book.
        Dim bookId As Integer = New CLS_Conf_Bloq().GetBookId(CLS_ProductCategoryDAO.BookName)
        Dim firstId As Integer = dao.Insert(New CLS_ProductCategoryInfo With {.Code = "BEB", .Name = "Bebidas", .IsActive = True})
        Dim secondId As Integer = dao.Insert(bookId, New CLS_ProductCategoryInfo With {.Code = "CAL", .Name = "Calientes", .ParentId = firstId})

        Dim second As CLS_ProductCategoryInfo = dao.GetEntityObject(secondId)
        Assert.Equal({"CAL", "Calientes"}, {second.Code, second.Name})
        Assert.Equal(firstId, second.ParentId)
        ' IsActive reads False when it was not set at insert.
        Assert.False(second.IsActive)
        Assert.True(dao.GetEntityObject(firstId).IsActive)

        second.IsActive = True
        second.Description = "Cafe y te"
        Assert.Equal(1, dao.Update(second))
        second.Name = "Bebidas calientes"
        Assert.Equal(1, dao.Update(bookId, second))
        Dim updated As CLS_ProductCategoryInfo = dao.GetEntityObject(secondId)
        Assert.Equal({"Bebidas calientes", "Cafe y te"}, {updated.Name, updated.Description})
        Assert.True(updated.IsActive)
        Assert.Equal(secondId, Assert.Single(dao.FindBy(New CLS_ProductCategoryInfo With {.Code = "CAL", .ParentId = firstId})).Id)
        ' Criteria combine, so code BEB with ParentId firstId matches nothing, and FindBy returns
        ' Nothing rather than an empty list.
        Assert.Null(dao.FindBy(New CLS_ProductCategoryInfo With {.Code = "BEB", .ParentId = firstId}))

        ' Delete returns the removed count, 1 and then 0 on a repeat, and deleting the child
        ' leaves the parent in place.
        Assert.Equal(1, dao.Delete(bookId, secondId))
        Assert.Null(dao.GetEntityObject(secondId))
        Assert.Equal(0, dao.Delete(bookId, secondId))
        Assert.NotNull(dao.GetEntityObject(firstId))
        Assert.Throws(Of Exception)(Function() dao.Insert(Nothing))
    End Sub

    <Fact>
    Public Sub CompanyProfile_IsWrittenAndReadThroughBothClasses()
        Dim company As New CLS_CompanyDAO()
        Dim compania As New CLS_CompaniaDAO()
        ' CLS_CompanyDAO and CLS_CompaniaDAO read and write one shared company record. The Id from
        ' Insert equals GetDocumentNumber in both classes.
        Dim id As Integer = company.Insert(New CLS_CompanyInfo With {.RFC = "AAA010101AAA", .RazonSocial = "Cafes del Sur", .Calle = "Reforma", .NoExterior = "12", .CodigoPostal = "06600", .Telefono1 = "555-0101", .Web = "cafes.example"})
        Assert.Equal(id, company.GetDocumentNumber())
        Dim read As CLS_CompanyInfo = company.GetEntityObject()
        Assert.Equal({"AAA010101AAA", "Cafes del Sur", "12", "555-0101", "06600"}, {read.RFC, read.RazonSocial, read.NoExterior, read.Telefono1, read.CodigoPostal})

        ' CLS_CompaniaInfo nests the address under DomicilioFical and spells the RFC as Rfc.
        Dim info As CLS_CompaniaInfo = compania.GetCompaniaInfo()
        Assert.Equal(id, info.Id)
        Assert.Equal({"AAA010101AAA", "Cafes del Sur", "Reforma"}, {info.Rfc, info.RazonSocial, info.DomicilioFical.Calle})
        Assert.Equal(id, compania.GetDocumentNumber())

        info.RazonSocial = "Cafes del Sur SA"
        info.DomicilioFical.noExterior = "12-B"
        info.Telefono = "555-0199"
        ' The change to RazonSocial made through CLS_CompaniaDAO shows up through CLS_CompanyDAO
        ' as well.
        Assert.Equal(1, compania.Update(info))
        Dim again As CLS_CompaniaInfo = compania.GetCompaniaInfo()
        Assert.Equal({"Cafes del Sur SA", "12-B", "555-0199"}, {again.RazonSocial, again.DomicilioFical.noExterior, again.Telefono})
        Assert.Equal("Cafes del Sur SA", company.GetEntityObject().RazonSocial)

        read.Web = "cafesdelsur.example"
        Assert.Equal(1, company.Update(read))
        Assert.Equal("cafesdelsur.example", company.GetEntityObject().Web)
        ' Column names are upper-cased before the check, so the schema's casing of RFC does not
        ' matter.
        Assert.Contains("RFC", compania.GetCompaniaTableSchema().Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName.ToUpperInvariant()))
        Assert.Throws(Of Exception)(Function() company.Insert(Nothing))
    End Sub

    <Fact>
    Public Sub ChartOfAccounts_InsertsReadsListsAndDeletesAccounts_AndItsLevelProcedureRuns()
        Dim dal As New CLS_CuentaContableDAL()
        ' BANCOS is a level-1 account, and the two banks below it are level 8 with IdCuentaPadre
        ' pointing at it.
        Dim bancos As Integer = dal.Insert(New CLS_CuentaContableInfo With {.CveCtaContable = "1100", .Descripcion = "BANCOS", .TipoCuenta = 1, .NivelSum = 1, .CategoriaCuenta = "A"})
        Dim norte As Integer = dal.Insert(New CLS_CuentaContableInfo With {.CveCtaContable = "1100-01", .Descripcion = "BANCO NORTE", .TipoCuenta = 1, .NivelSum = 8, .IdCuentaPadre = bancos, .EsDolares = True})
        Dim sur As Integer = dal.Insert(New CLS_CuentaContableInfo With {.CveCtaContable = "1100-02", .Descripcion = "BANCO SUR", .TipoCuenta = 1, .NivelSum = 8, .IdCuentaPadre = bancos})

        Dim read As CLS_CuentaContableInfo = dal.GetCuentaInfo("1100-01")
        Assert.Equal({norte, bancos}, {read.Id, read.IdCuentaPadre})
        Assert.Equal({"BANCO NORTE", "8"}, {read.Descripcion, CStr(read.NivelSum)})
        Assert.True(read.EsDolares)
        Assert.Equal("1100-02", dal.GetCuentaInfo(sur).CveCtaContable)
        Assert.Null(dal.GetCuentaInfo("9999"))
        Assert.Equal(3, dal.GetSimpleHelpTable().Rows.Count)

        ' CreateActualizaNivelesCuenta returns True on both calls, so creating the procedure can
        ' be repeated. Running it then fills Nivel1 of each child with the top key 1100.
        Assert.True(dal.CreateActualizaNivelesCuenta())
        Assert.True(dal.CreateActualizaNivelesCuenta())
        DataAccess.SqlHelper.ExecuteNonQuery("EXEC actualiza_niveles_ctacont", [GLOBAL].CONFIG.SystemConnectionString)
        Dim sumaria As DataRow = Assert.Single(dal.GetCuentasNivelX(1).Rows.Cast(Of DataRow)())
        Assert.Equal("1100", sumaria("CveCtaContable"))
        Dim detalle As DataTable = dal.GetCuentasByCtaPadre("1100")
        Assert.Equal({"1100-01", "1100-02"}, detalle.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("CveCtaContable"))).OrderBy(Function(c) c).ToArray())
        Assert.Equal({"1100", "1100"}, detalle.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Nivel1"))).ToArray())
        ' GetCuentasNivel8 takes the book Id; at this point only the two banks sit at level 8.
        Assert.Equal(2, dal.GetCuentasNivel8(New CLS_Conf_Bloq().GetBookId(CLS_CuentaContableDAL.BookName)).Rows.Count)
        Assert.Equal("BANCO SUR", Assert.Single(dal.GetCuentaByDescripcion("SUR").Rows.Cast(Of DataRow)())("Descripcion"))
        ' GetCuentasContablesExt takes a column list and a raw WHERE clause.
        Assert.Equal("1100-02", Assert.Single(dal.GetCuentasContablesExt("CveCtaContable", "Descripcion = 'BANCO SUR'").Rows.Cast(Of DataRow)())(0))
        ' AltaCuentaBySCR takes a comma-separated list of suffixes and a parent key and creates
        ' accounts such as 1100-18. Repeating suffix 18 still returns True without adding a
        ' duplicate, so the level-8 count goes from 2 to 4 (17 and 18).
        Assert.True(dal.AltaCuentaBySCR("17, 18", "1100"))
        Assert.True(dal.AltaCuentaBySCR("18", "1100"))
        Assert.Equal(bancos, dal.GetCuentaInfo("1100-18").IdCuentaPadre)
        Assert.Equal(4, dal.GetCuentasNivel8(New CLS_Conf_Bloq().GetBookId(CLS_CuentaContableDAL.BookName)).Rows.Count)

        ' Once 1100-02 is referenced in a statement-detail row, DeleteCuenta refuses, and its
        ' message names the statement and the account.
        DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO contactual.cat_tabest_det (nombre, fieldvalue) VALUES ('BALANCE GENERAL', '1100-02')", [GLOBAL].CONFIG.SystemConnectionString)
        Dim used As Exception = Assert.Throws(Of Exception)(Function() dal.DeleteCuenta("1100-02"))
        Assert.Contains("BALANCE GENERAL - 1100-02", used.Message)
        ' An unreferenced account deletes with count 1. The help table then holds 3 + 2 − 1 = 4
        ' accounts.
        Assert.Equal(1, dal.DeleteCuenta("1100-01"))
        Assert.Null(dal.GetCuentaInfo("1100-01"))
        Assert.Equal(4, dal.GetSimpleHelpTable().Rows.Count)
    End Sub

    ''' <summary>A line of a journal entry of March 2026 on the account, in department 100.</summary>
    Private Shared Function Line(ByVal Cuenta As String, ByVal Cargo As Double, ByVal Credito As Double) As CLS_PolizaInfo
        ' Every line shares the same department, period, dates and references; only the account
        ' and amounts vary.
        Return New CLS_PolizaInfo With {.CveCtaContable = Cuenta, .CveDepartamento = "100", .Cargo = Cargo, .Credito = Credito, .AnioProceso = 2026, .MesProceso = 3, .IdCapturaContable = 4,
            .FechaPoliza = #3/10/2026#, .FechaMovto = #3/10/2026#, .FechaDocumento = #3/10/2026#, .ReferenciaMovto = "CLI-01", .SerieReferencia = "A", .NumReferencia = "F-100"}
    End Function

    ''' <summary>Runs the work with a signed-in user (a journal entry records the user's initials).</summary>
    Private Shared Sub AsUser(ByVal Work As Action)
        ' AsUser swaps the global signed-in user and restores it in Finally, so a failing
        ' assertion cannot leave the test user behind for other tests.
        Dim signedIn = [GLOBAL].gUsuario
        [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "ana", .Iniciales = "AN"}
        Try
            Work()
        Finally
            [GLOBAL].gUsuario = signedIn
        End Try
    End Sub

    <Fact>
    Public Sub JournalEntry_IsSavedWithAFolio_AlsoInsideATransaction_AndChecked()
        AsUser(Sub()
            Dim dal As New CLS_PolizaDAL()
            Dim entry As New List(Of CLS_PolizaInfo) From {Line("1100-01", 116, 0), Line("4100", 0, 100), Line("2100", 0, 16)}
            ' 116 debit against 100 + 16 credit balances and is valid; 116 against 100 returns
            ' False. A negative amount throws instead of returning False.
            Assert.True(dal.PolizaEsValida(entry))
            Assert.False(dal.PolizaEsValida(New List(Of CLS_PolizaInfo) From {Line("1100-01", 116, 0), Line("4100", 0, 100)}))
            Assert.Throws(Of Exception)(Function() dal.PolizaEsValida(New List(Of CLS_PolizaInfo) From {Line("1100-01", -5, 0)}))

            ' Save returns the folio as a string. Lines get NumMovto 1 to 3 in list order, Debe
            ' and Haber from Cargo and Credito, year and month from the process fields, and the
            ' user's initials as UsuarioMod.
            Dim folio As String = dal.Save(entry)
            Assert.True(CInt(folio) > 0)
            Dim rows As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT Folio, NumMovto, Debe, Haber, YearInt, MonthInt, UsuarioMod FROM ePoliza WHERE Folio = " & CInt(folio) & " ORDER BY NumMovto", [GLOBAL].CONFIG.SystemConnectionString)
            Assert.Equal({1, 2, 3}, rows.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("NumMovto"))).ToArray())
            Assert.Equal({116D, 100D}, {CDec(rows.Rows(0)("Debe")), CDec(rows.Rows(1)("Haber"))})
            Assert.Equal({2026, 3}, {CInt(rows.Rows(0)("YearInt")), CInt(rows.Rows(0)("MonthInt"))})
            Assert.Equal("AN", rows.Rows(0)("UsuarioMod"))
            ' GetSaldoFactura returns 1 for the referenced invoice and 0 for an unknown one; the
            ' overload with a series gives the same result.
            Assert.Equal(1D, dal.GetSaldoFactura("CLI-01", "F-100"))
            Assert.Equal(1D, dal.GetSaldoFactura("CLI-01", "A", "F-100"))
            Assert.Equal(0D, dal.GetSaldoFactura("CLI-01", "F-999"))

            ' When Save is given a transaction object, committing and closing are left to the
            ' caller. The folio is the previous one plus one.
            Dim transaction As New DataAccess.CLS_SqlCommandWithTransaction([GLOBAL].CONFIG.SystemConnectionString)
            Dim second As String = dal.Save(New List(Of CLS_PolizaInfo) From {Line("1100-01", 50, 0), Line("4100", 0, 50)}, transaction)
            transaction.Transaction.Commit()
            transaction.Connection.Close()
            Assert.Equal(CInt(folio) + 1, CInt(second))
            Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM ePoliza WHERE Folio = " & CInt(second))))
            ' The unbalanced 50 against 10 makes Save throw. The year's row count stays at 3 + 2 =
            ' 5, so nothing from that entry was written.
            Assert.Throws(Of Exception)(Function() dal.Save(New List(Of CLS_PolizaInfo) From {Line("1100-01", 50, 0), Line("4100", 0, 10)}))
            Assert.Equal(5, CInt(Scalar("SELECT COUNT(*) FROM ePoliza WHERE YearInt = 2026")))
        End Sub)
    End Sub

    <Fact>
    Public Sub Balances_TrialBalanceOfAPeriod_AndYearlyBalances_AreComputedFromTheEntries()
        AsUser(Sub()
            Dim polizas As New CLS_PolizaDAL()
            ' In 2025, January moves 300 into the bank against 4100, and February moves 120 out of
            ' the bank to 5100.
            Dim enero As New List(Of CLS_PolizaInfo) From {Line("1100-01", 300, 0), Line("4100", 0, 300)}
            Dim febrero As New List(Of CLS_PolizaInfo) From {Line("1100-01", 0, 120), Line("5100", 120, 0)}
            For Each item In enero.Concat(febrero)
                item.AnioProceso = 2025
            Next
            enero.ForEach(Sub(item) item.MesProceso = 1)
            febrero.ForEach(Sub(item) item.MesProceso = 2)
            polizas.Save(enero)
            polizas.Save(febrero)

            Dim dal As New CLS_SaldoDAL("eSaldo")
            ' The named procedure and String.Empty must yield the same balance. For February the
            ' bank opens at 300, takes no debits and 120 credits, and closes at 180.
            For Each procedure As String In {"SP_BalanzaComprobacion", String.Empty}
                Dim balanza As DataTable = dal.BalanzaDeComprobacion(2, 2025, procedure)
                Dim banco As DataRow = balanza.Rows.Cast(Of DataRow)().Single(Function(r) CStr(r("CveCtaContable")) = "1100-01")
                Assert.Equal({300D, 0D, 120D, 180D}, {CDec(banco("SaldoInicial")), CDec(banco("Cargos")), CDec(banco("Abonos")), CDec(banco("SaldoFinal"))})
                Assert.Equal({"1100-01", "4100", "5100"}, balanza.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("CveCtaContable"))).ToArray())
            Next
            ' The January bank row, which sorts first, already closes at 300.
            Assert.Equal(300D, CDec(dal.BalanzaDeComprobacion(1, 2025, "SP_BalanzaComprobacion").Rows(0)("SaldoFinal")))

            ' Two calls each return three rows, so repeating the closing balance does not add
            ' rows.
            Assert.Equal(3, dal.BalanzaDeComprobacionCierre(2, 2025).Rows.Count)
            Assert.Equal(3, dal.BalanzaDeComprobacionCierre(2, 2025).Rows.Count)
            ' GetSaldosInvert gives signed yearly balances: 300 − 120 = 180 for the bank, −300 for
            ' the credited 4100, and 120 for 5100. A year with no entries gives no rows.
            Dim saldos As DataTable = dal.GetSaldosInvert(dal.eSaldosHeaderTableName, 2025)
            Assert.Equal({"1100-01|180", "4100|-300", "5100|120"}, saldos.Rows.Cast(Of DataRow)().OrderBy(Function(r) CStr(r("CveCtaContable"))).Select(Function(r) r("CveCtaContable") & "|" & CDec(r("Saldo")).ToString("0")).ToArray())
            Assert.Empty(dal.GetSaldosInvert(dal.eSaldosHeaderTableName, 2024).Rows)
        End Sub)
    End Sub

End Class
