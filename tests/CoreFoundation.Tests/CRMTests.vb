Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.CRM.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.CRM.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>CRM/DataLayer: classes whose rows live in the CRM books of the create script.</summary>
<Collection("StandIn")>
Public Class CRMTests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    <Fact>
    Public Sub Hotel_InsertsFindsUpdatesAndListsHotels()
        Dim firstId As Integer = CLS_HotelDAL.Insert(New CLS_HotelInfo With {.Code = "H01", .Name = "Hotel Mar", .Description = "Playa", .Server = "srv1", .Port = 1433, .StatType = "A"c, .EmailHotelAdministrator = "mar@hotel"})
        Dim secondId As Integer = CLS_HotelDAL.Insert(New CLS_HotelInfo With {.Code = "H02", .Name = "Hotel Sierra", .Description = "Montaña", .Server = "srv2", .Port = 8080, .StatType = "B"c})

        Dim read As CLS_HotelInfo = Assert.Single(CLS_HotelDAL.FindBy(New CLS_HotelInfo With {.Id = firstId}))
        Assert.Equal({"H01", "Hotel Mar", "Playa", "srv1", "mar@hotel"}, {read.Code, read.Name, read.Description, read.Server, read.EmailHotelAdministrator})
        Assert.Equal(1433, read.Port)
        Assert.Equal("A"c, read.StatType)

        read.Name = "Hotel Mar Azul"
        Assert.Equal(1, CLS_HotelDAL.Update(read))
        Assert.Equal(firstId, CInt(Assert.Single(CLS_HotelDAL.FindBy(New CLS_HotelInfo With {.Name = "Azul"})).Id))
        Assert.Equal(secondId, CInt(Assert.Single(CLS_HotelDAL.FindBy(New CLS_HotelInfo With {.Server = "srv2", .Port = 8080})).Id))

        Dim help As DataTable = CLS_HotelDAL.GetSimpleHelpTable()
        Assert.Equal({"Name", "Description"}, help.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({"Hotel Mar Azul", "Hotel Sierra"}, help.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).OrderBy(Function(n) n).ToArray())

        ' A deleted hotel (DTELEMIN) is left out of the search, not of the help list.
        SetColumn(CLS_HotelDAL.BookName, "DTELEMIN", 1, secondId)
        Assert.Null(CLS_HotelDAL.FindBy(New CLS_HotelInfo With {.Server = "srv2"}))
        Assert.Equal(2, CLS_HotelDAL.GetSimpleHelpTable().Rows.Count)

        Assert.Equal("El objeto HotelConfig es invalido", Assert.Throws(Of Exception)(Function() CLS_HotelDAL.Insert(Nothing)).Message)
        Assert.Equal("El objeto HotelConfig es invalido", Assert.Throws(Of Exception)(Function() CLS_HotelDAL.Update(New CLS_HotelInfo With {.Name = "Sin Id"})).Message)
    End Sub

    <Fact>
    Public Sub ClientSubset_InsertsReadsUpdatesSearchesAndReportsSubsets()
        Dim firstId As Integer = CLS_ClientSubsetDAL.Insert(New CLS_ClientSubsetInfo With {.Nombre = "VIP", .Descripcion = "Clientes VIP", .Sentencia = "SELECT * FROM Clientes WHERE Vip = 1"})
        Dim secondId As Integer = CLS_ClientSubsetDAL.Insert(New CLS_ClientSubsetInfo With {.Nombre = "O'Higgins", .Descripcion = "Región", .Sentencia = "SELECT 1"})

        Dim read As CLS_ClientSubsetInfo = CLS_ClientSubsetDAL.GetEntityObject(firstId)
        Assert.Equal({"VIP", "Clientes VIP", "SELECT * FROM Clientes WHERE Vip = 1"}, {read.Nombre, read.Descripcion, read.Sentencia})
        read.Descripcion = "Clientes preferentes"
        Assert.Equal(1, CLS_ClientSubsetDAL.Update(read))
        Assert.Equal("Clientes preferentes", CLS_ClientSubsetDAL.GetEntityObject(firstId).Descripcion)
        Assert.Null(CLS_ClientSubsetDAL.GetEntityObject(secondId + 100))

        Assert.Equal(secondId, Assert.Single(CLS_ClientSubsetDAL.FindBy(New CLS_ClientSubsetInfo With {.Nombre = "O'Higgins"})).Id)
        Assert.Equal({firstId, secondId}, CLS_ClientSubsetDAL.FindBy(New CLS_ClientSubsetInfo).Select(Function(s) s.Id).ToArray())
        Assert.Equal(2, CLS_ClientSubsetDAL.GetSimpleReport().Rows.Count)
        ' A subset whose status is 4 or more is left out of the search, not of the report.
        SetColumn(CLS_ClientSubsetDAL.BookName, "eBookStatus", 4, secondId)
        Assert.Equal(firstId, Assert.Single(CLS_ClientSubsetDAL.FindBy(New CLS_ClientSubsetInfo)).Id)
        Assert.Equal(2, CLS_ClientSubsetDAL.GetSimpleReport().Rows.Count)
        Assert.Equal("DataLayer Exception: Register null", Assert.Throws(Of Exception)(Function() CLS_ClientSubsetDAL.Insert(Nothing)).Message)

        ' The default view joins the client types, the business units and the clients.
        eBOOK.DataLayer.Functions.InsertinBook("iADM_ClientType", New List(Of CLS_FieldValues) From {New CLS_FieldValues("idClientType", 1, ModEnums.FieldType.Numero)})
        eBOOK.DataLayer.Functions.InsertinBook("eGRD_BUS", New List(Of CLS_FieldValues) From {New CLS_FieldValues("RncPAT", "101", ModEnums.FieldType.Texto)})
        eBOOK.DataLayer.Functions.InsertinBook("iADM_Client", New List(Of CLS_FieldValues) From {New CLS_FieldValues("RNC_REC", "101", ModEnums.FieldType.Texto), New CLS_FieldValues("Campo6", "Cliente Uno", ModEnums.FieldType.Texto)})
        Dim view As DataTable = DataAccess.SqlHelper.ExecuteDatatable(New CLS_ClientSubsetDAL().GetDefaultViewQuery(), [GLOBAL].CONFIG.SystemConnectionString)
        Dim row As DataRow = Assert.Single(view.Rows.Cast(Of DataRow))
        Assert.Equal({"1", "Cliente Uno"}, {CStr(row("BUS")), CStr(row("Cliente"))})
    End Sub

    <Fact>
    Public Sub GeneralConfig_InsertsReadsAndUpdatesTheSettingsRow()
        Assert.Equal(0, CLS_GeneralConfigDAL.GetEntityObject().Id)
        Dim id As Integer = CLS_GeneralConfigDAL.Insert(New CLS_GeneralConfigInfo With {.ClientNextCode = "C0001", .AllowFrontReplication = True})
        Dim read As CLS_GeneralConfigInfo = CLS_GeneralConfigDAL.GetEntityObject()
        Assert.Equal(id, read.Id)
        Assert.Equal("C0001", read.ClientNextCode)
        Assert.True(read.AllowFrontReplication)

        read.ClientNextCode = "C0002"
        read.AllowFrontReplication = False
        Assert.Equal(1, CLS_GeneralConfigDAL.Update(read))
        Dim updated As CLS_GeneralConfigInfo = CLS_GeneralConfigDAL.GetEntityObject()
        Assert.Equal({"C0002", "False"}, {updated.ClientNextCode, CStr(updated.AllowFrontReplication)})
        Assert.Equal("Error: 'GeneralCfg' argument invalid.", Assert.Throws(Of Exception)(Function() CLS_GeneralConfigDAL.Update(Nothing)).Message)
    End Sub

    <Fact>
    Public Sub CustomerAdditional_InsertsReadsUpdatesSearchesAndReportsPages()
        Dim firstId As Integer = CLS_CustomerAdditionalDAL.Insert(New CLS_CustomerAdditionalInfo With {.BookId = 21, .PageName = "Datos", .PageDescription = "Datos fiscales", .RelationFieldName = "RFC", .RelationType = 1, .ViewId = 3})
        Dim secondId As Integer = CLS_CustomerAdditionalDAL.Insert(New CLS_CustomerAdditionalInfo With {.BookId = 21, .PageName = "D'Angelo", .PageDescription = "Contactos", .RelationFieldName = "Clave", .RelationType = 2})

        Dim read As CLS_CustomerAdditionalInfo = CLS_CustomerAdditionalDAL.GetEntityObject(firstId)
        Assert.Equal({"Datos", "Datos fiscales", "RFC"}, {read.PageName, read.PageDescription, read.RelationFieldName})
        Assert.Equal({21, 1, 3}, {read.BookId, read.RelationType, read.ViewId})
        read.PageDescription = "Datos de facturación"
        Assert.Equal(1, CLS_CustomerAdditionalDAL.Update(read))
        Assert.Equal("Datos de facturación", CLS_CustomerAdditionalDAL.GetEntityObject(firstId).PageDescription)

        Assert.Equal(secondId, Assert.Single(CLS_CustomerAdditionalDAL.FindBy(New CLS_CustomerAdditionalInfo With {.PageName = "D'Angelo"})).Id)
        Assert.Equal(2, CLS_CustomerAdditionalDAL.FindBy(New CLS_CustomerAdditionalInfo With {.BookId = 21}).Count)

        Dim report As DataTable = CLS_CustomerAdditionalDAL.GetSimpleReport()
        Assert.Equal({firstId, secondId}, report.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Codigo"))).ToArray())
        Assert.Equal("Error al Insertar el Objeto. Error: [Objeto Nulo].", Assert.Throws(Of Exception)(Function() CLS_CustomerAdditionalDAL.Insert(Nothing)).Message)
    End Sub

    <Fact>
    Public Sub HotelCompanyRelation_InsertsUpdatesAndFindsRelations()
        Dim firstId As Integer = CLS_HotelCompanyRelationDAL.Insert(New CLS_HotelCompanyRelationInfo With {.HotelId = 7, .CompanyId = 70, .CompanyCode = "E070"})
        Dim secondId As Integer = CLS_HotelCompanyRelationDAL.Insert(New CLS_HotelCompanyRelationInfo With {.HotelId = 8, .CompanyId = 80, .CompanyCode = "E'080"})

        Dim read As CLS_HotelCompanyRelationInfo = Assert.Single(CLS_HotelCompanyRelationDAL.FindBy(New CLS_HotelCompanyRelationInfo With {.Id = firstId}))
        Assert.Equal({7L, 70L}, {CLng(read.HotelId), read.CompanyId})
        Assert.Equal("E070", read.CompanyCode)
        read.CompanyCode = "E071"
        Assert.Equal(1, CLS_HotelCompanyRelationDAL.Update(read))

        Assert.Equal(firstId, CInt(Assert.Single(CLS_HotelCompanyRelationDAL.FindBy(New CLS_HotelCompanyRelationInfo With {.CompanyCode = "071"})).Id))
        Assert.Equal(secondId, CInt(Assert.Single(CLS_HotelCompanyRelationDAL.FindBy(New CLS_HotelCompanyRelationInfo With {.CompanyCode = "'080"})).Id))
        Assert.Equal(2, CLS_HotelCompanyRelationDAL.FindBy(New CLS_HotelCompanyRelationInfo With {.HotelId = 7, .CompanyId = 80}).Count)
        Assert.Equal({firstId, secondId}, CLS_HotelCompanyRelationDAL.FindBy(New CLS_HotelCompanyRelationInfo).Select(Function(r) CInt(r.Id)).ToArray())
        Assert.Equal("Error: Invalid entity instance.", Assert.Throws(Of Exception)(Function() CLS_HotelCompanyRelationDAL.Update(New CLS_HotelCompanyRelationInfo With {.HotelId = 7})).Message)
    End Sub

    ' Its books come from Front's settings, whose names are hidden strings; only its own argument check runs.
    <Fact>
    Public Sub HotelCompany_RefusesAHotelIdOfZero()
        Assert.Equal("Error: Argument 'HotelId' can't be zero (0) or negative.", Assert.Throws(Of Exception)(Function() CLS_HotelCompanyDAL.GetLocalHotelCompanies(0)).Message)
    End Sub

    ''' <summary>Sets one column of a book's document, as the programs that keep the book do.</summary>
    Private Shared Sub SetColumn(ByVal BookName As String, ByVal Column As String, ByVal Value As Integer, ByVal Id As Integer)
        Using connection As New SqlConnection([GLOBAL].CONFIG.SystemConnectionString),
              command As New SqlCommand(String.Format("UPDATE {0} SET {1} = @Value WHERE NUM_DOC = @Id", eBOOK.DataLayer.Functions.GetHeaderTableName(BookName), Column), connection)
            command.Parameters.AddWithValue("@Value", Value)
            command.Parameters.AddWithValue("@Id", Id)
            connection.Open()
            Assert.Equal(1, command.ExecuteNonQuery())
        End Using
    End Sub

    <Fact>
    Public Sub BasicReports_ScriptsAndTheContactsViewRunOverTheCompanyBooks()
        For Each values As Object() In {New Object() {1, 1, "Activo"}, New Object() {2, 2, "Cerrado"}}
            Book("eStatus", {"IDSTATUS", "IDESTADO", "ES_05"}, values)
        Next
        Book("eCompany", {"IDORGCOMPANY", "NOMBREORGCOMPANY", "IDSTATUS"}, {1, "Acme", 1})
        Book("eCompany", {"IDORGCOMPANY", "NOMBREORGCOMPANY", "IDSTATUS"}, {2, "Beta", 2})
        Book("ePerson", {"IDPERSONA", "Nombre", "TELEFONOPERSONA", "MAILPERSONA"}, {1, "Ana Pérez", "555-1", "ana@acme"})
        Book("ePerson", {"IDPERSONA", "Nombre", "TELEFONOPERSONA", "MAILPERSONA"}, {2, "Luis Gómez", "555-2", "luis@beta"})
        Book("eContact", {"IDCONTACT", "IDSTATUS", "CODIGOCONTACTO"}, {1, 1, "C01"})
        Book("eContact", {"IDCONTACT", "IDSTATUS", "CODIGOCONTACTO"}, {2, 2, "C02"})
        Book("eCompanyContact", {"IDCOMPANYCONTACT", "IDORGCOMPANY", "IDPERSONACONTACTO", "IDCONTACT", "IDSTATUS", "NOMBRECARGO"}, {1, 1, 1, 1, 1, "Ejecutivo de ventas"})
        Book("eCompanyContact", {"IDCOMPANYCONTACT", "IDORGCOMPANY", "IDPERSONACONTACTO", "IDCONTACT", "IDSTATUS", "NOMBRECARGO"}, {2, 2, 2, 2, 2, "Gerente"})
        Book("eActivity", {"IDACTIVITY", "Nombre", "PRIMER_NOMBRE", "PRIMER_APELLIDO", "EJECUTIVO"}, {1, "Visita", "Ana", "Pérez", "Ana"})
        Book("eActivity", {"IDACTIVITY", "Nombre", "PRIMER_NOMBRE", "PRIMER_APELLIDO", "EJECUTIVO"}, {2, "Llamada", "Luis", "Gómez", "Luis"})
        Using connection As New SqlConnection([GLOBAL].CONFIG.SystemConnectionString),
              command As New SqlCommand("INSERT INTO MINETRA_ACTIVITIES_X_STATES (IDACTIVITY, IDORGCOMPANY, IDSTATUS) VALUES (@Id, @Id, @Id)", connection)
            command.Parameters.Add("@Id", SqlDbType.Int)
            connection.Open()
            For Each id As Integer In {1, 2}
                command.Parameters("@Id").Value = id
                command.ExecuteNonQuery()
            Next
        End Using

        Dim pending As DataRow = Assert.Single(Report(CLS_BasicReportsDAL.GetPendingActivitiesReportScript()))
        Assert.Equal({"Visita", "1", "Activo", "Acme"}, {CStr(pending("NOMBRE")), CStr(pending("FICHA")), CStr(pending("ACTIVIDAD")), CStr(pending("EMPRESA"))})
        Assert.Equal("Luis  Gómez ", CStr(Assert.Single(Report(CLS_BasicReportsDAL.GetCompletedActivitiesReportScript()))("NOMBRE")))
        Assert.Equal({"Ana", "Acme"}, Assert.Single(Report(CLS_BasicReportsDAL.GetPendingsByExecutivesReportScript())).ItemArray.Skip(2).Take(2).Select(Function(v) CStr(v)).ToArray())
        Assert.Equal(2, Report(CLS_BasicReportsDAL.GetCompaniesAndContactsReportScript()).Count)

        CLS_BasicReportsDAL.GetCompanyContactsViewScript()
        CLS_BasicReportsDAL.GetCompanyContactsViewScript()
        Assert.Equal({"Acme", "Beta"}, Report(CLS_BasicReportsDAL.GetAllCompaniesReportScript()).Select(Function(r) CStr(r("empresa"))).ToArray())
        Dim executive As DataRow = Assert.Single(Report(CLS_BasicReportsDAL.GetCompaniesByExecutivesReportScript()))
        Assert.Equal({"Ana Pérez", "Activo", "ana@acme", "C01"}, {CStr(executive("nombre")), CStr(executive("status")), CStr(executive("mail")), CStr(executive("contacto"))})
        Assert.Equal({"Activo", "Cerrado"}, Report(CLS_BasicReportsDAL.GetCompaniesByCoreBusinessReportScript()).Select(Function(r) CStr(r("status"))).ToArray())
    End Sub

    Private Shared Sub Book(ByVal BookName As String, ByVal Fields As String(), ByVal Values As Object())
        eBOOK.DataLayer.Functions.InsertinBook(BookName, Fields.Select(Function(f, i) New CLS_FieldValues(f, Values(i), If(TypeOf Values(i) Is String, ModEnums.FieldType.Texto, ModEnums.FieldType.Numero))).ToList())
    End Sub

    Private Shared Function Report(ByVal Script As String) As List(Of DataRow)
        Return DataAccess.SqlHelper.ExecuteDatatable(Script, [GLOBAL].CONFIG.SystemConnectionString).Rows.Cast(Of DataRow).ToList()
    End Function

End Class
