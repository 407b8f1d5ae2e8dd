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
        Assert.DoesNotContain(dal.GetEntityObject().Rows.Cast(Of DataRow)(), Function(r) CInt(r("Id")) = secondId)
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

    ' J115
    <Fact>
    Public Sub BookTreeStructCfg_ShowsAndMovesATreeOfTwoFieldsOverABook()
        Dim catalogo As New CLS_CatalogoConfigDAL()
        Dim parentId As Integer = catalogo.Insert(New CLS_CatalogoConfigInfo With {.Code = "100", .Name = "Activo"})
        Dim cashId As Integer = catalogo.Insert(New CLS_CatalogoConfigInfo With {.Code = "110", .Name = "Caja", .IdCatalog = parentId})
        Dim banksId As Integer = catalogo.Insert(New CLS_CatalogoConfigInfo With {.Code = "120", .Name = "Bancos", .IdCatalog = parentId})
        Dim bookId As Integer = CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT Cve_bloq FROM p_Bloques WHERE Nombre_bloq = 'iCatalogoConfig'", [GLOBAL].CONFIG.SystemConnectionString))

        Dim dal As New CLS_BookTreeStructCfg()
        Dim cfgId As Integer = dal.Insert(New CLS_BookTreeStructCfgInfo With {.BookId = bookId, .Code = "ARB", .Title = "Arbol de cuentas", .ParentFieldName = "IdCatalog", .AllowDelete = False, .AccountCaracterNumber = 3})
        Dim otherId As Integer = dal.Insert(New CLS_BookTreeStructCfgInfo With {.BookId = bookId + 1000, .Code = "OTRO", .Title = "Otro"})
        CLS_BookTreeStructFields.Insert(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = cfgId, .FieldName = "Name", .FieldDescription = "Nombre", .Order = 2})
        CLS_BookTreeStructFields.Insert(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = cfgId, .FieldName = "Code", .FieldDescription = "Codigo", .Order = 1})

        Dim cfg As CLS_BookTreeStructCfgInfo = dal.GetEntityObject(cfgId)
        Assert.Equal({"ARB", "Arbol de cuentas", "IdCatalog"}, {cfg.Code, cfg.Title, cfg.ParentFieldName})
        Assert.False(cfg.AllowDelete)
        Assert.True(cfg.AllowEdit)
        Assert.Equal({"Code", "Name"}, cfg.FieldCfg.Select(Function(f) f.FieldName).ToArray())

        Dim tree As DataTable = dal.GetSimpleTreeView(bookId, cfg.ParentFieldName, cfg.FieldCfg)
        Dim rows As DataRow() = tree.Select("Codigo IN ('100', '110', '120')")
        Assert.Equal({"100", "110", "120"}, rows.Select(Function(r) CStr(r("Codigo"))).ToArray())
        Assert.Equal({"Activo", "Caja", "Bancos"}, rows.Select(Function(r) CStr(r("Nombre"))).ToArray())
        Assert.Equal({parentId, parentId}, rows.Skip(1).Select(Function(r) CInt(r("IdCatalog"))).ToArray())
        Assert.Throws(Of Exception)(Function() dal.GetSimpleTreeView(bookId, "IdCatalog", New List(Of CLS_BookTreeStructFieldInfo)))

        Dim moves As New DataTable()
        moves.Columns.Add("ParentField", GetType(Integer))
        moves.Columns.Add("RowId", GetType(Integer))
        moves.Rows.Add(cashId, banksId)
        Assert.True(dal.UpdateTreeHierarchy(bookId, "IdCatalog", moves.Select()))
        Assert.Equal(cashId, catalogo.GetEntityObject(banksId).IdCatalog)
        Assert.Equal(parentId, catalogo.GetEntityObject(cashId).IdCatalog)

        cfg.Title = "Arbol"
        Assert.Equal(1L, dal.Update(cfg))
        Assert.Equal(cfgId, Assert.Single(dal.FindBy(New CLS_BookTreeStructCfgInfo With {.Title = "arbol", .AccountCaracterNumber = 3})).Id)
        Assert.True(CLS_BookTreeStructFields.ClearPreviousFields(cfgId))
        Assert.Null(dal.GetEntityObject(cfgId).FieldCfg)
        Assert.True(dal.Delete(otherId))
        Assert.Null(dal.GetEntityObject(otherId))
    End Sub

    ' J116
    <Fact>
    Public Sub BookTreeStructFields_InsertsReadsUpdatesAndFindsFields()
        Dim firstId As Integer = CLS_BookTreeStructFields.Insert(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = 9001, .FieldName = "Clave", .FieldDescription = "Clave de la cuenta", .Order = 1})
        Dim secondId As Integer = CLS_BookTreeStructFields.Insert(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = 9001, .FieldName = "Nombre", .FieldDescription = "Nombre", .Order = 2})
        Dim read As CLS_BookTreeStructFieldInfo = CLS_BookTreeStructFields.GetEntityObject(secondId)
        Assert.Equal({9001, 2}, {read.TreeCfgId, read.Order})
        read.FieldDescription = "Nombre de la cuenta"
        Assert.Equal(1L, CLS_BookTreeStructFields.Update(read))
        Assert.Equal(secondId, Assert.Single(CLS_BookTreeStructFields.FindBy(New CLS_BookTreeStructFieldInfo With {.FieldDescription = "DE LA CUENTA", .Order = 2})).Id)
        Assert.Equal({firstId, secondId}, CLS_BookTreeStructFields.FindBy(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = 9001}).Select(Function(f) f.Id).ToArray())
        Assert.Null(CLS_BookTreeStructFields.FindBy(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = 9002}))
    End Sub

    ' J119
    <Fact>
    Public Sub CicloDeFirmas_InsertsReadsUpdatesDeletesAndRunsItsTerminalProcess()
        Dim processId As Integer = AddRow("iProceso", "Clave", "FIN", "Descripción", "Cierre del ciclo")
        AddRow("iProceso", "Clave", "AUX", "Descripción", "Auxiliar")
        Dim dal As New CLS_CicloDeFirmasDAL()
        Dim firstId As Integer = dal.Insert(New CLS_CicloDeFirmasInfo With {.Clave = "CF1", .Nombre = "Compras", .Descripcion = "Firmas de compras", .BookId = 40, .PermitirCancelar = True, .ProcesoTerminalCiclo = processId, .ActivarFirmaLote = True, .ReporteLotes = 3})
        Dim secondId As Integer = dal.Insert(New CLS_CicloDeFirmasInfo With {.Clave = "CF2", .Nombre = "Ventas", .BookId = 41})

        Dim read As CLS_CicloDeFirmasInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"CF1", "Compras", "Firmas de compras"}, {read.Clave, read.Nombre, read.Descripcion})
        Assert.Equal({True, False, True}, {read.PermitirCancelar, read.PermitirDescartar, read.ActivarFirmaLote})
        Assert.Equal({40, processId, 3}, {read.BookId, read.ProcesoTerminalCiclo, read.ReporteLotes})
        Assert.Equal(secondId, dal.GetEntityObject("CF2").Id)
        Assert.Equal(secondId, CInt(Assert.Single(dal.getEntityObjectByBookId(41).Rows.Cast(Of DataRow)())("Id")))

        read.Nombre = "Compras nacionales"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("Compras nacionales", dal.GetEntityObject(firstId).Nombre)
        Assert.Equal(2, dal.GetSimpleHelpTable().Rows.Count)

        Assert.Equal(2, dal.GetProcessHelpTable().Rows.Count)
        Assert.Equal("FIN", Assert.Single(dal.GetProcessHelpById(firstId).Rows.Cast(Of DataRow)())("Clave"))
        Assert.Empty(dal.GetProcessHelpById(secondId).Rows)

        Dim table As String = Functions.GetHeaderTableName(CLS_CicloDeFirmasDAL.BookName)
        DataAccess.SqlHelper.ExecuteNonQuery("CREATE PROCEDURE dbo.CierraCiclo16 @Id INT AS BEGIN UPDATE " & table & " SET Reportelotes = 99 WHERE NUM_DOC = @Id; SELECT @@ROWCOUNT END", [GLOBAL].CONFIG.SystemConnectionString)
        Assert.Equal(1, dal.ExecuteProcedureTerminalCF("EXEC dbo.CierraCiclo16 " & firstId))
        Assert.Equal(99, dal.GetEntityObject(firstId).ReporteLotes)
        Assert.Equal(0, dal.ExecuteProcedureTerminalCF("EXEC dbo.NoExiste16"))

        dal.Delete(secondId)
        Assert.Null(dal.GetEntityObject("CF2"))
    End Sub

    ' J120
    <Fact>
    Public Sub ComplementaryTemplateControls_KeepTheirRelationsThroughAnUpdate()
        Dim dal As New CLS_ComplementaryTemplateControls()
        Dim id As Integer = dal.Insert(New CLS_ComplementaryTemplateControlInfo With {.ControlType = 2, .Name = "txtTotal", .Caption = "Total", .CoordX = 10, .CoordY = 20, .TemplateId = 5, .PageIndex = 1, .Height = 20, .Width = 80, .SourceType = 1, .SourceId = 3, .TabIndex = 4,
            .Relations = New List(Of CLS_ComplementaryTemplateControlRelationInfo) From {New CLS_ComplementaryTemplateControlRelationInfo("Importe", "TOTAL"), New CLS_ComplementaryTemplateControlRelationInfo("Cliente", "CLIENTE")}})
        Dim otherId As Integer = dal.Insert(New CLS_ComplementaryTemplateControlInfo With {.ControlType = 7, .Name = "lblNota", .Caption = "O'Brien", .TemplateId = 6})
        Assert.Equal(id + 1, otherId)

        Dim read As CLS_ComplementaryTemplateControlInfo = dal.GetEntityObject(id)
        Assert.Equal({"txtTotal", "Total"}, {read.Name, read.Caption})
        Assert.Equal({10S, 20S, 80S}, {read.CoordX, read.CoordY, read.Width})
        Assert.Equal({"Importe", "Cliente"}, read.Relations.Select(Function(r) r.BookSourceField).ToArray())

        read.Caption = "Gran total"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal(0, dal.Update(New CLS_ComplementaryTemplateControlInfo With {.Id = 999999, .Name = "nada"}))
        Assert.Equal("Gran total", dal.GetEntityObject(id).Caption)
        Assert.Equal({"TOTAL", "CLIENTE"}, dal.GetControlRelations(id).Select(Function(r) r.TargetPrompt).ToArray())
        Assert.Null(dal.GetControlRelations(otherId))

        Assert.Equal("O'Brien", Assert.Single(dal.FindBy(New CLS_ComplementaryTemplateControlInfo With {.ControlType = 7})).Caption)
    End Sub

    ' J121
    <Fact>
    Public Sub ContactDirectoryConfig_ValidatesInsertsReadsUpdatesFindsAndDeletes()
        Dim dal As New CLS_ContactDirectoryConfigDAL()
        Dim firstId As Integer = dal.Insert(New CLS_ContactDirectoryConfigInfo With {.BookId = 12, .Code = "CLI", .Name = "Clientes", .Description = "Directorio de clientes", .IsPublic = True})
        Dim secondId As Integer = dal.Insert(New CLS_ContactDirectoryConfigInfo With {.BookId = 13, .Code = "PRV", .Name = "Proveedores"})
        Assert.Equal(firstId + 1, secondId)
        Assert.Throws(Of Exception)(Function() dal.Insert(New CLS_ContactDirectoryConfigInfo With {.BookId = 14, .Code = "CLI", .Name = "Otro"}))

        Dim read As CLS_ContactDirectoryConfigInfo = dal.GetDirectoryConfig(firstId)
        Assert.Equal({"CLI", "Clientes", "Directorio de clientes"}, {read.Code, read.Name, read.Description})
        Assert.True(read.IsPublic)
        Assert.Equal(secondId, dal.GetDirectoryConfig("PRV").Id)
        Assert.True(dal.ConfigurationIsValid(read))
        Assert.Throws(Of Exception)(Function() dal.ConfigurationIsValid(New CLS_ContactDirectoryConfigInfo With {.Id = firstId, .Code = "CLI", .Name = "Clientes"}))
        Assert.Throws(Of Exception)(Function() dal.ConfigurationIsValid(New CLS_ContactDirectoryConfigInfo With {.BookId = 12, .Code = "NUEVO", .Name = "Nuevo"}))

        read.Name = "Clientes nacionales"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal(firstId, Assert.Single(dal.FindBy(New CLS_ContactDirectoryConfigInfo With {.Name = "Clientes nacionales"})).Id)
        Assert.Equal(2, dal.GetSimpleHelpTable().Rows.Count)

        dal.Delete(secondId)
        Assert.Null(dal.GetDirectoryConfig(secondId))
        Assert.Equal(0, dal.GetId("PRV"))
    End Sub

    ' J122
    <Fact>
    Public Sub DatabaseConnection_StoresProfilesWhoseConnectionStringOpensTheServer()
        Dim firstId As Integer = CLS_DatabaseConnection.Insert(New CLS_DatabaseConnectionInfo With {.DatabaseType = CLS_DatabaseConnectionInfo.eDatabaseType.SQL_Server, .Server = Fixture.HostName, .Database = "eBook", .UserName = "sa", .Password = "standin", .ProgramName = "Nomina", .ProgramSectionName = "Calculo"})
        Dim secondId As Integer = CLS_DatabaseConnection.Insert(New CLS_DatabaseConnectionInfo With {.Server = "otro", .Database = "Pass", .ProgramName = "Nomina", .ProgramSectionName = "Reportes"})
        Assert.Equal(firstId + 1, secondId)

        Dim read As CLS_DatabaseConnectionInfo = New CLS_DatabaseConnection().GetEntityObject("Nomina", "Calculo")
        Assert.Equal(firstId, read.Id)
        Assert.Equal({"eBook", "sa", "standin"}, {read.Database, read.UserName, read.Password})
        Using connection As New SqlConnection(CLS_DatabaseConnection.GetConnectionString(read))
            connection.Open()
            Assert.Equal("eBook", connection.Database)
        End Using

        Dim second As CLS_DatabaseConnectionInfo = CLS_DatabaseConnection.GetEntityObject(secondId)
        second.Server = "127.0.0.2"
        Assert.Equal(1L, CLS_DatabaseConnection.Update(second))
        Assert.Equal("127.0.0.2", CLS_DatabaseConnection.GetEntityObject(secondId).Server)
        Assert.Equal({firstId, secondId}, CLS_DatabaseConnection.FindBy(New CLS_DatabaseConnectionInfo With {.ProgramName = "Nomina"}).Select(Function(c) c.Id).OrderBy(Function(i) i).ToArray())
        Assert.Equal(secondId, Assert.Single(CLS_DatabaseConnection.FindBy(New CLS_DatabaseConnectionInfo With {.Database = "Pass"})).Id)
        Assert.Throws(Of Exception)(Function() CLS_DatabaseConnection.GetConnectionString(Nothing))
    End Sub

    ' J123
    <Fact>
    Public Sub FirmaDelDocumento_FindsSignaturesByCycleDocumentAndGroup_AndAssemblesTriggerText()
        Dim dal As New CLS_FirmaDelDocumentoDAL()
        Dim signed As New Date(2026, 5, 6, 10, 0, 0)
        Dim firstId As Integer = dal.Insert(New CLS_FirmaDelDocumentoInfo With {.Ciclo = 7, .DocId = 70, .GrupoFirmante = 3, .GrupoOrden = 2, .Iniciales = "AN", .FechaFirmado = signed, .FirmaEncriptada = "x1", .DocumentoBookId = 12})
        Dim secondId As Integer = dal.Insert(New CLS_FirmaDelDocumentoInfo With {.Ciclo = 7, .DocId = 70, .GrupoFirmante = 4, .GrupoOrden = 1, .Iniciales = "LU", .Cancelada = True, .FechaCancelacion = signed})
        Dim otherId As Integer = dal.Insert(New CLS_FirmaDelDocumentoInfo With {.Ciclo = 8, .DocId = 70, .GrupoFirmante = 3, .GrupoOrden = 1})

        Dim read As CLS_FirmaDelDocumentoInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"AN", "x1"}, {read.Iniciales, read.FirmaEncriptada})
        Assert.Equal(signed, read.FechaFirmado)
        Assert.False(read.Cancelada)
        Assert.True(dal.GetEntityObject(secondId).Cancelada)

        Dim ids = Function(t As DataTable) t.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("Id"))).ToArray()
        Assert.Equal({secondId, firstId}, ids(dal.getEntityObjectByIdDoc(7, 70, 0)))
        Assert.Equal({firstId}, ids(dal.getEntityObjectByIdDoc(7, 70, 1)))
        Assert.Equal(2, dal.getEntityObjectByCicloDocumentoDataTable(7, 70).Rows.Count)
        Assert.Equal(secondId, dal.getEntityObjectByCicloDocumentoCancelar(7, 70, 1).Id)
        Assert.Equal({firstId}, ids(dal.getEntityObjectsbyCicloGrupo(7, 3)))
        Assert.Equal({firstId, otherId}, ids(dal.GetEntityObjectByGrupo(3)).OrderBy(Function(i) i).ToArray())

        read.Iniciales = "ANA"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("ANA", dal.GetEntityObject(firstId).Iniciales)
        dal.Delete(otherId)
        Assert.Empty(dal.GetEntityObjectByGrupo(3).Select("Id = " & otherId))

        Dim cs As String = [GLOBAL].CONFIG.SystemConnectionString
        Dim header As String = "CREATE TRIGGER [dbo].[iTrigger] ON [dbo].[iTriggers] FOR INSERT,UPDATE AS"
        For Each line As String In {header, "DECLARE @a INT", "DECLARE @b INT", "SET @a = 1", "SET @b = 2", "UPDATE t SET c = @a ", "WHERE d = @b", "GO"}
            DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO iTriggers (ObjectTable, TriggerName, Settings) VALUES ('trDOCUMENTO', 'trFirma', '" & line & "')", cs)
        Next
        DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO iTriggers_Config (TriggerTable) VALUES ('trDOCUMENTO')", cs)
        Assert.Equal("UPDATE t SET c = @a WHERE d = @b", dal.getTriggerData("trFirma"))
        Assert.Equal(header, dal.getTriggerData("trNoExiste"))
        Assert.True(dal.ExistsBookTrigger(0))
        Assert.True(dal.ExistsDefaultTrigger_Config(0))
        Assert.False(dal.ExistsDefaultTrigger_Config(1))
    End Sub

    ' J124
    <Fact>
    Public Sub FirmasPorLote_GivesTheNextFolioAndMarksDocumentsOfABatch()
        Dim dal As New CLS_FirmasPorLoteDAL()
        Assert.Equal(0, dal.GetNextFolio())
        Dim signed As New Date(2026, 6, 1)
        Dim batch As New CLS_FirmaPorLoteInfo With {.ClaveLote = "L1", .DescripcionLote = "Lote uno", .FechaFirmado = signed, .FolioLote = 1, .CicloFirmaId = 7, .Paso = 2}
        batch.Detalle.Add(New CLS_FirmasPorLoteDETInfo With {.IdDocumento = 70})
        batch.Detalle.Add(New CLS_FirmasPorLoteDETInfo With {.IdDocumento = 71, .Devuelto = True})
        Dim firstId As Integer = dal.Insert(batch)
        Dim secondId As Integer = dal.Insert(New CLS_FirmaPorLoteInfo With {.ClaveLote = "L2", .FechaFirmado = signed, .FolioLote = 2, .CicloFirmaId = 7, .Paso = 2})
        Assert.Equal(2, dal.GetNextFolio())

        Dim read As CLS_FirmaPorLoteInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"L1", "Lote uno"}, {read.ClaveLote, read.DescripcionLote})
        Assert.Equal({1, 7, 2}, {read.FolioLote, read.CicloFirmaId, read.Paso})
        Assert.Equal({70, 71}, read.Detalle.Select(Function(d) d.IdDocumento).ToArray())
        Assert.Equal({False, True}, read.Detalle.Select(Function(d) d.Devuelto).ToArray())

        read.DescripcionLote = "Lote revisado"
        Assert.Equal(1, dal.update(read))
        Assert.Equal(2, dal.GetEntityObject(firstId).Detalle.Count)

        Dim detail As String = New CLS_MAESTRA().GetDetailTableName(CLS_FirmasPorLoteDAL.BookName)
        Dim cs As String = [GLOBAL].CONFIG.SystemConnectionString
        DataAccess.SqlHelper.ExecuteNonQuery("UPDATE " & detail & " SET CicloId = 7, Paso = 2 WHERE NUM_DOC = " & firstId & " AND IdDocumento = 70", cs)
        Assert.True(dal.DeleteDET(firstId, 7, 2))
        Assert.False(dal.DeleteDET(firstId, 7, 3))
        Assert.Equal(2, CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT Estado FROM " & detail & " WHERE NUM_DOC = " & firstId & " AND IdDocumento = 70", cs)))

        dal.Delete(secondId)
        Assert.Equal(0, dal.GetNextFolio())
        Assert.Equal(firstId, CInt(Assert.Single(dal.GetSimpleHelpTable().Rows.Cast(Of DataRow)())("Id")))
    End Sub

    ' J127
    <Fact>
    Public Sub IntegradorConfig_InsertsReadsUpdatesAndReports()
        Dim dal As New CLS_IntegradorConfigDAL()
        Dim firstId As Integer = dal.Insert(New CLS_IntegradorConfigInfo With {.Clave = "INT1", .Nombre = "Ventas", .Descripcion = "Integrador de ventas", .BookId = 12, .UsarAgenda = True, .ShowEmailButton = True, .SysAdd = True})
        Dim secondId As Integer = dal.Insert(New CLS_IntegradorConfigInfo With {.Clave = "INT2", .Nombre = "Compras"})

        Dim read As CLS_IntegradorConfigInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"INT1", "Ventas", "Integrador de ventas"}, {read.Clave, read.Nombre, read.Descripcion})
        Assert.Equal({True, True, True, False}, {read.UsarAgenda, read.ShowEmailButton, read.SysAdd, read.NoAdd})
        Assert.Equal(secondId, dal.GetEntityObject("INT2").Id)
        Assert.Equal(secondId, dal.GetId("INT2"))

        read.Clave = "VTA-1"
        dal.Update(read)
        Assert.Equal(firstId, dal.GetEntityObject("VTA-1").Id)
        Assert.Null(dal.GetEntityObject("INT1"))

        Dim report As DataTable = dal.GetSimpleReport()
        Assert.Equal({"VTA-1", "INT2"}, report.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Clave"))).ToArray())
        Dim bookId As Integer = CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT Cve_bloq FROM p_Bloques WHERE Nombre_bloq = 'iIntegradorConfig'", [GLOBAL].CONFIG.SystemConnectionString))
        Assert.Single(dal.GetViewTableIntegradorBook(bookId).Rows)
    End Sub

    ' J128
    <Fact>
    Public Sub IntegradorPestanas_InsertsReadsUpdatesFindsAndReportsTabs()
        Dim dal As New CLS_IntegradorPestanasDAL()
        Dim firstId As Integer = dal.Insert(New CLS_IntegradorPestanasInfo With {.IdConfiguracion = 500, .BookId = 12, .PageName = "Clientes", .PageDescription = "Datos del cliente", .RelationFieldName = "IdCliente", .RelationType = CType(1, CLS_IntegradorPestanasInfo.eRelationType), .OrderIndex = 2})
        Dim secondId As Integer = dal.Insert(New CLS_IntegradorPestanasInfo With {.IdConfiguracion = 500, .BookId = 13, .PageName = "Pedidos", .OrderIndex = 1})

        Dim read As CLS_IntegradorPestanasInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"Clientes", "Datos del cliente", "IdCliente"}, {read.PageName, read.PageDescription, read.RelationFieldName})
        Assert.Equal(1, CInt(read.RelationType))
        Assert.Equal(secondId, dal.GetTabId_ByIntregadorIdAndTabName(500, "Pedidos"))
        Assert.Equal(0, dal.GetTabId_ByIntregadorIdAndTabName(501, "Pedidos"))

        read.PageDescription = "Cliente"
        dal.Update(read)
        Assert.Equal("Cliente", dal.GetEntityObject(firstId).PageDescription)
        Assert.Equal(firstId, Assert.Single(dal.FindBy(New CLS_IntegradorPestanasInfo With {.RelationType = CType(1, CLS_IntegradorPestanasInfo.eRelationType)})).Id)

        Assert.Equal({secondId, firstId}, dal.GetSimpleReport().Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("IDPESTANA"))).ToArray())
        Assert.Equal(2, dal.GetSimpleReportByIdConfig(500).Rows.Count)
        Assert.Empty(dal.GetSimpleReportByIdConfig(501).Rows)
    End Sub

    ' J129
    <Fact>
    Public Sub Matricula_GivesConsecutiveFolios_AndItsScriptReturnsTheFolioAsPolizaRunsIt()
        Dim dal As New CLS_MatriculaDal()
        Dim firstId As Integer = dal.Insert(New CLS_MatriculaInfo With {.Serie = "A", .Descripcion = "Serie A", .NextFol = 10})
        Dim secondId As Integer = dal.Insert(New CLS_MatriculaInfo With {.Serie = "B", .Descripcion = "Serie B", .NextFol = 1})
        Assert.Equal("Serie A", dal.GetMatriculas(firstId).Descripcion)
        Dim second As CLS_MatriculaInfo = dal.GetMatriculas("B")
        Assert.Equal(secondId, second.Id)
        second.Descripcion = "Serie de notas"
        Assert.Equal(1, dal.Update(second))
        Assert.Equal("Serie de notas", dal.GetMatriculas(secondId).Descripcion)

        Dim cs As String = [GLOBAL].CONFIG.SystemConnectionString
        [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "ana", .Iniciales = "AN"}
        Try
            Assert.Equal(10, dal.GetFolio("A"))
            Assert.Equal(10, CInt(DataAccess.SqlHelper.ExecuteScalar(dal.GetOrCreateFolioScript("A"), cs)))
            Assert.Equal(11, dal.GetFolio("A"))
            Assert.Equal(11, CInt(DataAccess.SqlHelper.ExecuteScalar(dal.GetOrCreateFolioScript("A"), cs)))
            Assert.Equal(12, dal.GetFolio("A"))
            Assert.Equal(2, CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM trazabilidad WHERE Serie = 'A' AND Usua = 'AN'", cs)))

            Dim polizaSerie As String = "select TOP 1 [Folio] from _matriculacontable where IdCapturaContable = 3 AND AñoProceso = 26 AND MesProceso = 04 "
            Assert.Equal(2, CInt(DataAccess.SqlHelper.ExecuteScalar(dal.GetOrCreateFolioScript(polizaSerie), cs)))
            Assert.Equal(3, dal.GetFolio(polizaSerie))
        Finally
            [GLOBAL].gUsuario = Nothing
        End Try
        Assert.Equal(0, dal.GetFolio("Z"))
    End Sub

End Class
