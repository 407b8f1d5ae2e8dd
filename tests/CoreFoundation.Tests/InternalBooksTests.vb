Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>eBOOK/DataLayer/InternalBooks: classes whose rows live in the internal books of the create script.</summary>
<Collection("StandIn")>
Public Class InternalBooksTests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    ' J114
    <Fact>
    Public Sub BookSpecialEvent_InsertsReadsUpdatesSearchesAndDeletesEvents()
        Dim first As New BookSpecialEventInfo With {.BookId = 114, .ViewId = 1, .EventTypeId = 2, .xBookDelegateName = "Libro.AlGuardar", .InParameters = "folio", .OutParameters = "total"}
        Dim second As New BookSpecialEventInfo With {.BookId = 114, .ViewId = 1, .EventTypeId = 3, .xBookDelegateName = "O'Brien.AlAbrir"}
        Dim firstId As Integer = CLS_BookSpecialEvent.Insert(first)
        Dim secondId As Integer = CLS_BookSpecialEvent.Insert(second)
        Assert.Equal(firstId + 1, secondId)

        Dim read As BookSpecialEventInfo = CLS_BookSpecialEvent.GetEntityObject(firstId)
        Assert.Equal({114, 1, 2}, {read.BookId, read.ViewId, read.EventTypeId})
        Assert.Equal({"Libro.AlGuardar", "folio", "total"}, {read.xBookDelegateName, read.InParameters, read.OutParameters})

        read.EventTypeId = 4
        read.InParameters = "no se escribe"
        Assert.Equal(1L, CLS_BookSpecialEvent.Update(read))
        Dim updated As BookSpecialEventInfo = CLS_BookSpecialEvent.GetEntityObject(firstId)
        Assert.Equal(4, updated.EventTypeId)
        Assert.Equal("folio", updated.InParameters)

        Assert.Equal({firstId, secondId}, CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.BookId = 114}).Select(Function(e) e.Id).OrderBy(Function(i) i).ToArray())
        Assert.Equal(secondId, Assert.Single(CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.xBookDelegateName = "O'Brien.AlAbrir"})).Id)

        Using connection As New SqlConnection([GLOBAL].CONFIG.SystemConnectionString),
              command As New SqlCommand("DELETE FROM " & Functions.GetHeaderTableName(CLS_BookSpecialEvent.BookName) & " WHERE num_doc = @Id", connection)
            command.Parameters.AddWithValue("@Id", secondId)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
        Assert.Null(CLS_BookSpecialEvent.GetEntityObject(secondId))
        Assert.Equal(String.Empty, Functions.GetHeaderTableName("iNoSuchBook"))
    End Sub

    <Fact>
    Public Sub BookSpecialEvent_FindByWithNoMatch_IsNothing_AndUpdateOfAMissingEvent_WritesNoRow()
        Assert.Null(CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.BookId = 115}))
        Assert.Equal(0L, CLS_BookSpecialEvent.Update(New BookSpecialEventInfo With {.Id = 999999, .BookId = 115}))
        Assert.Null(CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.BookId = 115}))
    End Sub

End Class

' issue 16
''' <summary>InternalBooks I: the books that configure a system (J109-J113, J115-J116, J118-J129).</summary>
<Collection("StandIn")>
Public Class InternalBooksITests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    ''' <summary>Writes a document of the book through the book engine; returns its id.</summary>
    Private Shared Function AddRow(ByVal Book As String, ParamArray Fields As Object()) As Integer
        Dim values As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
        For i As Integer = 0 To Fields.Length - 1 Step 2
            values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(CStr(Fields(i)), Fields(i + 1), If(TypeOf Fields(i + 1) Is String, FieldType.Texto, FieldType.Numero)))
        Next
        Return Functions.InsertinBook(Book, values)
    End Function

    ' J109
    <Fact>
    Public Sub AccountingSystem_InsertsReadsUpdatesVerifiesCodesAndDeletes()
        Dim dal As New CLS_AccountingSystemDAL()
        Dim firstId As Integer = dal.Insert(New CLS_AccountingSystemInfo With {.Clave = "CONT01", .Nombre = "Contabilidad", .Descripcion = "General", .IdBookPolizas = 7, .IdAuxMensual = 9, .BookRelacionCuentaDepto = 11, .IdBalanceGeneral = "12", .EsEmpresaConsolidadora = "S"})
        Dim secondId As Integer = dal.Insert(New CLS_AccountingSystemInfo With {.Clave = "O'CONT", .Nombre = "Consolidada"})
        Assert.Equal(firstId + 1, secondId)

        Dim read As CLS_AccountingSystemInfo = dal.GetEntityObjects(firstId)
        Assert.Equal({"CONT01", "Contabilidad", "General", "12", "S", ""}, {read.Clave, read.Nombre, read.Descripcion, read.IdBalanceGeneral, read.EsEmpresaConsolidadora, read.IdEstadoResultados})
        Assert.Equal({7, 9, 11}, {read.IdBookPolizas, read.IdAuxMensual, read.BookRelacionCuentaDepto})
        Assert.Equal(secondId, dal.GetEntityObjects("O'CONT").Id)
        Assert.Null(dal.GetEntityObjects(0))

        read.Nombre = "Contable"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("Contable", dal.GetEntityObjects(firstId).Nombre)

        Assert.True(dal.VerifyCodeField("cont01"))
        Assert.True(dal.VerifyCodeField("O'CONT"))
        Assert.False(dal.VerifyCodeField("CONT99"))

        Assert.Equal(1, dal.Delete(secondId))
        Assert.Null(dal.GetEntityObjects(secondId))
        Assert.Equal({firstId}, dal.GetEntityObjects().Select(Function(a) a.Id).ToArray())
    End Sub

    ' J118
    <Fact>
    Public Sub CatalogoConfig_InsertsReadsUpdatesVerifiesCodesAndDeletes()
        Dim dal As New CLS_CatalogoConfigDAL()
        Dim firstId As Integer = dal.Insert(New CLS_CatalogoConfigInfo With {.Code = "CTA", .Name = "Cuentas", .Description = "Catalogo de cuentas", .IdCatalog = 3, .IdTreeConfig = 4})
        Dim secondId As Integer = dal.Insert(New CLS_CatalogoConfigInfo With {.Code = "DEP", .Name = "Departamentos"})
        Assert.Equal(firstId + 1, secondId)

        Dim read As CLS_CatalogoConfigInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"CTA", "Cuentas", "Catalogo de cuentas"}, {read.Code, read.Name, read.Description})
        Assert.Equal({3, 4}, {read.IdCatalog, read.IdTreeConfig})
        Assert.Equal(secondId, dal.GetEntityObject("DEP").Id)

        read.Name = "Cuentas contables"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("Cuentas contables", dal.GetEntityObject(firstId).Name)

        Assert.True(dal.VerifyCodeField("DEP"))
        Assert.False(dal.VerifyCodeField("XYZ"))

        dal.Delete(secondId)
        Assert.Null(dal.GetEntityObject(secondId))
        Assert.Equal(1, dal.GetEntityObject().Rows.Count)
    End Sub

    ' J110
    <Fact>
    Public Sub ActiveUsers_InsertsReadsUpdatesAndDeletesByUserName()
        Dim dal As New CLS_ActiveUsersDAL()
        Dim started As New Date(2026, 3, 4, 9, 30, 0)
        Dim firstId As Integer = dal.Insert(New CLS_ActiveUsersEntity With {.UsuarioActivo = "ana", .FechaDeInicio = started, .Seccion = "Contabilidad", .IdCaptura = 5})
        Dim secondId As Integer = dal.Insert(New CLS_ActiveUsersEntity With {.UsuarioActivo = "o'brien", .FechaDeInicio = started, .Seccion = "Ventas"})
        Assert.Equal(firstId + 1, secondId)

        Dim read As CLS_ActiveUsersEntity = dal.GetEntityObjects(firstId)
        Assert.Equal({"ana", "Contabilidad"}, {read.UsuarioActivo, read.Seccion})
        Assert.Equal(started, read.FechaDeInicio)
        Assert.Equal(5.0, read.IdCaptura)

        read.Seccion = "Tesoreria"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("Tesoreria", dal.GetEntityObjects(firstId).Seccion)

        dal.Delete("o'brien")
        dal.Delete("nadie")
        Assert.Null(dal.GetEntityObjects(secondId))
        Assert.Equal({firstId}, dal.GetEntityObjects().Select(Function(u) u.Id).ToArray())
        Assert.Equal(1, dal.GetSimpleHelpTable().Rows.Count)
    End Sub

    ' J111
    <Fact>
    Public Sub AlertasConfig_InsertsReadsUpdatesAndListsOnlyActiveAlerts()
        Dim dal As New CLS_AlertasConfigDAL()
        Dim activeId As Integer = dal.Insert(New CLS_AlertasConfigInfo With {.Activo = True, .IdProceso = 2, .Titulo = "Cierre", .Valor = "Cerrar el mes", .Instrucciones = "Antes del dia 5"})
        Dim inactiveId As Integer = dal.Insert(New CLS_AlertasConfigInfo With {.Activo = False, .Titulo = "Respaldo", .Valor = "Respaldar"})
        Assert.Equal(activeId + 1, inactiveId)

        Dim read As CLS_AlertasConfigInfo = dal.GetEntityObject(activeId)
        Assert.True(read.Activo)
        Assert.Equal({"Cierre", "Cerrar el mes", "Antes del dia 5"}, {read.Titulo, read.Valor, read.Instrucciones})
        Assert.Equal(inactiveId, dal.GetId("Respaldo"))
        Assert.False(dal.GetEntityObject("Respaldo").Activo)

        Dim active As DataTable = dal.GetActiveAlerts()
        Assert.Equal(activeId, CInt(Assert.Single(active.Rows.Cast(Of DataRow)())("Id")))

        read.Valor = "Cerrar el periodo"
        dal.Update(read)
        Assert.Equal("Cerrar el periodo", dal.GetEntityObject(activeId).Valor)
        Assert.Equal(2, dal.GetSimpleHelpTable().Rows.Count)

        dal.Delete(inactiveId)
        Assert.Equal(1, dal.VerifyNewAlerts().Count)
    End Sub

    ' J112, J113, J125, J126
    <Fact>
    Public Sub HelpLists_ReadTheRowsOfTheirBooks()
        AddRow("f_inf_label_list", "anio", 2024)
        AddRow("f_inf_label_list", "anio", 2026)
        Assert.Equal({2026, 2024}, CLS_AniosDAL.GetSimpleHelpTable().Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("id"))).ToArray())

        Dim shared1 As Integer = AddRow("INF_AyudasTablerosCrystal", "consulta", "SELECT 1", "title", "General")
        Dim forFive As Integer = AddRow("INF_AyudasTablerosCrystal", "consulta", "SELECT 5", "title", "Filtro 5", "idfiltro", 5)
        AddRow("INF_AyudasTablerosCrystal", "consulta", "SELECT 6", "title", "Filtro 6", "idfiltro", 6)
        Assert.Equal({forFive, shared1}, CLS_AyudaTableroslCrystalDAL.GetSimpleHelpTable(5).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("Id"))).ToArray())

        AddRow("iQuestions", "Grupo", "fmdCustomDocumentCollection")
        AddRow("iQuestions", "Grupo", "otro")
        Assert.Equal("fmdCustomDocumentCollection", Assert.Single(New CLS_ForumQuestionDAL().GetSimpleHelpTable().Rows.Cast(Of DataRow)())("Grupo"))

        AddRow("iForumTopic", "status", 1, "group", "B")
        AddRow("iForumTopic", "status", 1, "group", "A")
        AddRow("iForumTopic", "status", 0, "group", "C")
        Assert.Equal({"A", "B"}, New CLS_ForumTopic().GetSimpleHelpTable().Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("group"))).ToArray())
    End Sub

End Class
