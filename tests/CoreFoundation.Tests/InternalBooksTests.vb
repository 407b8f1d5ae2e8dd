Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>eBOOK/DataLayer/InternalBooks: classes whose rows live in the internal books of the create script.</summary>
<Collection("StandIn")>
Public Class InternalBooksTests

    ''' <summary>
    ''' The fixture comes from the shared xUnit collection, so every test class here works against
    ''' the same databases. Shared state such as the global connection string, the current user and
    ''' triggers created by one test are seen by the tests that run after it.
    ''' </summary>
    Private ReadOnly Fixture As StandInFixture

    ''' <summary>
    ''' xUnit passes in the collection fixture. The field is read only where a test needs the
    ''' fixture's host name to build a connection profile that really opens.
    ''' </summary>
    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    <Fact>
    Public Sub BookSpecialEvent_InsertsReadsUpdatesSearchesAndDeletesEvents()
        ' The first event fills InParameters and OutParameters so that the read-back and the
        ' partial update below have values to compare against.
        Dim first As New BookSpecialEventInfo With {.BookId = 114, .ViewId = 1, .EventTypeId = 2, .xBookDelegateName = "Libro.AlGuardar", .InParameters = "folio", .OutParameters = "total"}
        ' The delegate name contains an embedded apostrophe. The FindBy by delegate name further
        ' down checks that a quote inside a criterion still matches the stored row.
        Dim second As New BookSpecialEventInfo With {.BookId = 114, .ViewId = 1, .EventTypeId = 3, .xBookDelegateName = "O'Brien.AlAbrir"}
        ' Insert returns the new document id. The next assertion expects consecutive inserts to
        ' get ids exactly one apart, for example 7 then 8.
        Dim firstId As Integer = CLS_BookSpecialEvent.Insert(first)
        Dim secondId As Integer = CLS_BookSpecialEvent.Insert(second)
        Assert.Equal(firstId + 1, secondId)

        Dim read As BookSpecialEventInfo = CLS_BookSpecialEvent.GetEntityObject(firstId)
        ' Packing several fields into one array lets a single assertion compare them in order and
        ' report the first mismatch.
        Assert.Equal({114, 1, 2}, {read.BookId, read.ViewId, read.EventTypeId})
        Assert.Equal({"Libro.AlGuardar", "folio", "total"}, {read.xBookDelegateName, read.InParameters, read.OutParameters})

        read.EventTypeId = 4
        read.InParameters = "no se escribe"
        ' Update reports one affected row as a Long. The re-read below shows that EventTypeId is
        ' written while InParameters keeps its stored value, so Update writes only some columns.
        Assert.Equal(1L, CLS_BookSpecialEvent.Update(read))
        Dim updated As BookSpecialEventInfo = CLS_BookSpecialEvent.GetEntityObject(firstId)
        Assert.Equal(4, updated.EventTypeId)
        Assert.Equal("folio", updated.InParameters)

        ' FindBy with only BookId set returns both events. The ids are sorted because the test
        ' does not rely on the order FindBy returns them in.
        Assert.Equal({firstId, secondId}, CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.BookId = 114}).Select(Function(e) e.Id).OrderBy(Function(i) i).ToArray())
        ' The criterion value contains an apostrophe. Exactly one match is expected, the second
        ' event, so the quote has to be carried into the query correctly.
        Assert.Equal(secondId, Assert.Single(CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.xBookDelegateName = "O'Brien.AlAbrir"})).Id)

        ' The event is removed through a parameterised ADO.NET command against the book's header
        ' table, keyed on the num_doc column. The check after it relies only on GetEntityObject.
        Using connection As New SqlConnection([GLOBAL].CONFIG.SystemConnectionString),
              command As New SqlCommand("DELETE FROM " & Functions.GetHeaderTableName(CLS_BookSpecialEvent.BookName) & " WHERE num_doc = @Id", connection)
            command.Parameters.AddWithValue("@Id", secondId)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
        ' After the row is gone, GetEntityObject returns Nothing rather than throwing.
        Assert.Null(CLS_BookSpecialEvent.GetEntityObject(secondId))
        ' GetHeaderTableName gives an empty string for a book name it cannot resolve, without
        ' raising an error.
        Assert.Equal(String.Empty, Functions.GetHeaderTableName("iNoSuchBook"))
    End Sub

    <Fact>
    Public Sub BookSpecialEvent_FindByWithNoMatch_IsNothing_AndUpdateOfAMissingEvent_WritesNoRow()
        ' FindBy with no matching rows returns Nothing, not an empty list. Callers have to test
        ' for Nothing before they enumerate.
        Assert.Null(CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.BookId = 115}))
        ' Updating an id that does not exist returns 0. The FindBy that follows confirms the call
        ' did not insert the row instead.
        Assert.Equal(0L, CLS_BookSpecialEvent.Update(New BookSpecialEventInfo With {.Id = 999999, .BookId = 115}))
        Assert.Null(CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.BookId = 115}))
    End Sub

End Class

''' <summary>InternalBooks: the books that configure a system.</summary>
<Collection("StandIn")>
Public Class InternalBooksITests

    ''' <summary>
    ''' The fixture is injected through the shared collection. The tests in this class go through
    ''' the book engine and the data-access classes rather than through the fixture itself.
    ''' </summary>
    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    ''' <summary>Writes a document of the book through the book engine; returns its id.</summary>
    Private Shared Function AddRow(ByVal Book As String, ParamArray Fields As Object()) As Integer
        ' Fields comes as alternating name and value entries, so an even count is required. With
        ' an odd count, Fields(i + 1) runs past the end of the array and the loop throws.
        Dim values As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
        For i As Integer = 0 To Fields.Length - 1 Step 2
            ' The field type is picked from the runtime type of the value: a String becomes Texto
            ' and anything else, such as an Integer year or filter id, becomes Numero.
            values.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(CStr(Fields(i)), Fields(i + 1), If(TypeOf Fields(i + 1) Is String, FieldType.Texto, FieldType.Numero)))
        Next
        ' InsertinBook writes one document with these field values and returns its id. Tests use
        ' that id to predict which rows a help query returns.
        Return Functions.InsertinBook(Book, values)
    End Function

    <Fact>
    Public Sub AccountingSystem_InsertsReadsUpdatesVerifiesCodesAndDeletes()
        Dim dal As New CLS_AccountingSystemDAL()
        ' The first system fills every field, including numeric book ids, so the read-back can
        ' check each column. IdEstadoResultados is left unset on purpose.
        Dim firstId As Integer = dal.Insert(New CLS_AccountingSystemInfo With {.Clave = "CONT01", .Nombre = "Contabilidad", .Descripcion = "General", .IdBookPolizas = 7, .IdAuxMensual = 9, .BookRelacionCuentaDepto = 11, .IdBalanceGeneral = "12", .EsEmpresaConsolidadora = "S"})
        ' The code contains an apostrophe. The lookup by code and VerifyCodeField below both use
        ' it to exercise quoting.
        Dim secondId As Integer = dal.Insert(New CLS_AccountingSystemInfo With {.Clave = "O'CONT", .Nombre = "Consolidada"})
        Assert.Equal(firstId + 1, secondId)

        Dim read As CLS_AccountingSystemInfo = dal.GetEntityObjects(firstId)
        ' IdEstadoResultados was never assigned, and it reads back as an empty string, not
        ' Nothing.
        Assert.Equal({"CONT01", "Contabilidad", "General", "12", "S", ""}, {read.Clave, read.Nombre, read.Descripcion, read.IdBalanceGeneral, read.EsEmpresaConsolidadora, read.IdEstadoResultados})
        Assert.Equal({7, 9, 11}, {read.IdBookPolizas, read.IdAuxMensual, read.BookRelacionCuentaDepto})
        ' GetEntityObjects is overloaded: an Integer looks up by id and a String looks up by the
        ' Clave code.
        Assert.Equal(secondId, dal.GetEntityObjects("O'CONT").Id)
        ' Id 0 matches no row and yields Nothing.
        Assert.Null(dal.GetEntityObjects(0))

        read.Nombre = "Contable"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("Contable", dal.GetEntityObjects(firstId).Nombre)

        ' The code is given in lower case yet is found, so the code check does not depend on case
        ' for these values.
        Assert.True(dal.VerifyCodeField("cont01"))
        Assert.True(dal.VerifyCodeField("O'CONT"))
        ' A code that was never inserted makes VerifyCodeField return False. Callers can use it to
        ' test whether a code is free.
        Assert.False(dal.VerifyCodeField("CONT99"))

        ' Delete returns the count of rows removed, here 1.
        Assert.Equal(1, dal.Delete(secondId))
        Assert.Null(dal.GetEntityObjects(secondId))
        ' The overload without arguments lists every system. The expected single id assumes the
        ' book holds only the rows this test added.
        Assert.Equal({firstId}, dal.GetEntityObjects().Select(Function(a) a.Id).ToArray())
    End Sub

    <Fact>
    Public Sub CatalogoConfig_InsertsReadsUpdatesVerifiesCodesAndDeletes()
        Dim dal As New CLS_CatalogoConfigDAL()
        ' IdCatalog and IdTreeConfig are set on the first entry only, so the second shows how
        ' unset numeric fields behave.
        Dim firstId As Integer = dal.Insert(New CLS_CatalogoConfigInfo With {.Code = "CTA", .Name = "Cuentas", .Description = "Catalogo de cuentas", .IdCatalog = 3, .IdTreeConfig = 4})
        Dim secondId As Integer = dal.Insert(New CLS_CatalogoConfigInfo With {.Code = "DEP", .Name = "Departamentos"})
        Assert.Equal(firstId + 1, secondId)

        Dim read As CLS_CatalogoConfigInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"CTA", "Cuentas", "Catalogo de cuentas"}, {read.Code, read.Name, read.Description})
        Assert.Equal({3, 4}, {read.IdCatalog, read.IdTreeConfig})
        ' GetEntityObject with a String looks up by Code. With an Integer it looks up by id.
        Assert.Equal(secondId, dal.GetEntityObject("DEP").Id)

        read.Name = "Cuentas contables"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("Cuentas contables", dal.GetEntityObject(firstId).Name)

        Assert.True(dal.VerifyCodeField("DEP"))
        Assert.False(dal.VerifyCodeField("XYZ"))

        ' The Delete result is not checked here. Removal is proved by the Nothing lookup and by
        ' the listing below.
        dal.Delete(secondId)
        Assert.Null(dal.GetEntityObject(secondId))
        ' The overload without arguments returns a DataTable with an Id column, not a list of
        ' entities.
        Assert.DoesNotContain(dal.GetEntityObject().Rows.Cast(Of DataRow)(), Function(r) CInt(r("Id")) = secondId)
    End Sub

    <Fact>
    Public Sub ActiveUsers_InsertsReadsUpdatesAndDeletesByUserName()
        Dim dal As New CLS_ActiveUsersDAL()
        ' A fixed timestamp with whole seconds, so the exact equality after the round trip does
        ' not depend on fractional precision.
        Dim started As New Date(2026, 3, 4, 9, 30, 0)
        Dim firstId As Integer = dal.Insert(New CLS_ActiveUsersEntity With {.UsuarioActivo = "ana", .FechaDeInicio = started, .Seccion = "Contabilidad", .IdCaptura = 5})
        Dim secondId As Integer = dal.Insert(New CLS_ActiveUsersEntity With {.UsuarioActivo = "o'brien", .FechaDeInicio = started, .Seccion = "Ventas"})
        Assert.Equal(firstId + 1, secondId)

        Dim read As CLS_ActiveUsersEntity = dal.GetEntityObjects(firstId)
        Assert.Equal({"ana", "Contabilidad"}, {read.UsuarioActivo, read.Seccion})
        Assert.Equal(started, read.FechaDeInicio)
        ' IdCaptura is compared with the Double 5.0, which matches a floating-point property. An
        ' Integer 5 would not compare equal in this overload.
        Assert.Equal(5.0, read.IdCaptura)

        read.Seccion = "Tesoreria"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("Tesoreria", dal.GetEntityObjects(firstId).Seccion)

        ' This Delete overload takes the user name instead of an id and returns the number of rows
        ' removed. It is 1 for the user with the apostrophe and 0 for a name that is not there.
        Assert.Equal(1, dal.Delete("o'brien"))
        Assert.Equal(0, dal.Delete("nadie"))
        Assert.Null(dal.GetEntityObjects(secondId))
        Assert.Equal({firstId}, dal.GetEntityObjects().Select(Function(u) u.Id).ToArray())
        ' The help table counts what is left after the deletion, here the one remaining session.
        Assert.Equal(1, dal.GetSimpleHelpTable().Rows.Count)
    End Sub

    <Fact>
    Public Sub AlertasConfig_InsertsReadsUpdatesAndListsOnlyActiveAlerts()
        Dim dal As New CLS_AlertasConfigDAL()
        ' One alert is active and one inactive, so the active-only listing can be told apart from
        ' the full help table.
        Dim activeId As Integer = dal.Insert(New CLS_AlertasConfigInfo With {.Activo = True, .IdProceso = 2, .Titulo = "Cierre", .Valor = "Cerrar el mes", .Instrucciones = "Antes del dia 5"})
        Dim inactiveId As Integer = dal.Insert(New CLS_AlertasConfigInfo With {.Activo = False, .Titulo = "Respaldo", .Valor = "Respaldar"})
        Assert.Equal(activeId + 1, inactiveId)

        Dim read As CLS_AlertasConfigInfo = dal.GetEntityObject(activeId)
        Assert.True(read.Activo)
        Assert.Equal({"Cierre", "Cerrar el mes", "Antes del dia 5"}, {read.Titulo, read.Valor, read.Instrucciones})
        ' GetId resolves an alert by its Titulo.
        Assert.Equal(inactiveId, dal.GetId("Respaldo"))
        Assert.False(dal.GetEntityObject("Respaldo").Activo)

        ' GetActiveAlerts returns only rows with Activo set. Assert.Single fails if the inactive
        ' alert leaks in.
        Dim active As DataTable = dal.GetActiveAlerts()
        Assert.Equal(activeId, CInt(Assert.Single(active.Rows.Cast(Of DataRow)())("Id")))

        read.Valor = "Cerrar el periodo"
        ' The Update result is not asserted. The re-read proves the new Valor was stored.
        dal.Update(read)
        Assert.Equal("Cerrar el periodo", dal.GetEntityObject(activeId).Valor)
        ' Unlike the active listing, the help table includes inactive alerts too, so both rows
        ' count.
        Assert.Equal(2, dal.GetSimpleHelpTable().Rows.Count)

        Assert.Equal(1, dal.Delete(inactiveId))
        ' VerifyNewAlerts is checked only after the inactive alert is deleted. At that point it
        ' yields one entry, matching the single active alert left.
        Assert.Equal(1, dal.VerifyNewAlerts().Count)
    End Sub

    <Fact>
    Public Sub HelpLists_ReadTheRowsOfTheirBooks()
        ' Each row of the label book holds only a year.
        AddRow("f_inf_label_list", "anio", 2024)
        AddRow("f_inf_label_list", "anio", 2026)
        ' The help table exposes the year itself in its id column and lists the newest first.
        Assert.Equal({2026, 2024}, CLS_AniosDAL.GetSimpleHelpTable().Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("id"))).ToArray())

        Dim shared1 As Integer = AddRow("INF_AyudasTablerosCrystal", "consulta", "SELECT 1", "title", "General")
        ' One help row carries filter 5, another carries filter 6, and the first carries none.
        Dim forFive As Integer = AddRow("INF_AyudasTablerosCrystal", "consulta", "SELECT 5", "title", "Filtro 5", "idfiltro", 5)
        AddRow("INF_AyudasTablerosCrystal", "consulta", "SELECT 6", "title", "Filtro 6", "idfiltro", 6)
        ' Asking for filter 5 returns the filter-5 row and the row without a filter, in that
        ' order, and leaves out the filter-6 row.
        Assert.Equal({forFive, shared1}, CLS_AyudaTableroslCrystalDAL.GetSimpleHelpTable(5).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("Id"))).ToArray())

        AddRow("iQuestions", "Grupo", "fmdCustomDocumentCollection")
        AddRow("iQuestions", "Grupo", "otro")
        ' Only the question whose Grupo equals fmdCustomDocumentCollection appears in the help
        ' table. The other group is filtered out.
        Assert.Equal("fmdCustomDocumentCollection", Assert.Single(New CLS_ForumQuestionDAL().GetSimpleHelpTable().Rows.Cast(Of DataRow)())("Grupo"))

        AddRow("iForumTopic", "status", 1, "group", "B")
        AddRow("iForumTopic", "status", 1, "group", "A")
        AddRow("iForumTopic", "status", 0, "group", "C")
        ' Only topics with status 1 are listed, sorted by group. A and B come back in that order,
        ' and C with status 0 is dropped.
        Assert.Equal({"A", "B"}, New CLS_ForumTopic().GetSimpleHelpTable().Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("group"))).ToArray())
    End Sub

    <Fact>
    Public Sub BookTreeStructCfg_ShowsAndMovesATreeOfTwoFieldsOverABook()
        Dim catalogo As New CLS_CatalogoConfigDAL()
        Dim parentId As Integer = catalogo.Insert(New CLS_CatalogoConfigInfo With {.Code = "100", .Name = "Activo"})
        ' Both children point at the parent through IdCatalog. That is the column the tree
        ' configuration below names as its parent field.
        Dim cashId As Integer = catalogo.Insert(New CLS_CatalogoConfigInfo With {.Code = "110", .Name = "Caja", .IdCatalog = parentId})
        Dim banksId As Integer = catalogo.Insert(New CLS_CatalogoConfigInfo With {.Code = "120", .Name = "Bancos", .IdCatalog = parentId})
        ' The numeric book id is read straight from p_Bloques by the book's name, because the tree
        ' methods take a book id.
        Dim bookId As Integer = CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT Cve_bloq FROM p_Bloques WHERE Nombre_bloq = 'iCatalogoConfig'", [GLOBAL].CONFIG.SystemConnectionString))

        Dim dal As New CLS_BookTreeStructCfg()
        Dim cfgId As Integer = dal.Insert(New CLS_BookTreeStructCfgInfo With {.BookId = bookId, .Code = "ARB", .Title = "Arbol de cuentas", .ParentFieldName = "IdCatalog", .AllowDelete = False, .AccountCaracterNumber = 3})
        ' This configuration points at another book id and serves only as the row that is deleted
        ' at the end.
        Dim otherId As Integer = dal.Insert(New CLS_BookTreeStructCfgInfo With {.BookId = bookId + 1000, .Code = "OTRO", .Title = "Otro"})
        ' Fields are inserted out of order, Name with Order 2 before Code with Order 1. The
        ' read-back checks they come back sorted by Order.
        CLS_BookTreeStructFields.Insert(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = cfgId, .FieldName = "Name", .FieldDescription = "Nombre", .Order = 2})
        CLS_BookTreeStructFields.Insert(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = cfgId, .FieldName = "Code", .FieldDescription = "Codigo", .Order = 1})

        Dim cfg As CLS_BookTreeStructCfgInfo = dal.GetEntityObject(cfgId)
        Assert.Equal({"ARB", "Arbol de cuentas", "IdCatalog"}, {cfg.Code, cfg.Title, cfg.ParentFieldName})
        Assert.False(cfg.AllowDelete)
        ' AllowEdit was never set, yet it reads back True, while AllowDelete keeps the False it
        ' was given.
        Assert.True(cfg.AllowEdit)
        Assert.Equal({"Code", "Name"}, cfg.FieldCfg.Select(Function(f) f.FieldName).ToArray())

        ' GetSimpleTreeView builds the tree from the book, the parent field and the configured
        ' fields. Each field's column is named by its FieldDescription, so Code appears as Codigo
        ' and Name as Nombre.
        Dim tree As DataTable = dal.GetSimpleTreeView(bookId, cfg.ParentFieldName, cfg.FieldCfg)
        ' The book may hold other catalogue rows, so only the three inserted codes are selected.
        ' DataTable.Select without a sort keeps the order of the table.
        Dim rows As DataRow() = tree.Select("Codigo IN ('100', '110', '120')")
        Assert.Equal({"100", "110", "120"}, rows.Select(Function(r) CStr(r("Codigo"))).ToArray())
        Assert.Equal({"Activo", "Caja", "Bancos"}, rows.Select(Function(r) CStr(r("Nombre"))).ToArray())
        ' Skipping the parent leaves the two children, and each carries the parent's id in the
        ' IdCatalog column.
        Assert.Equal({parentId, parentId}, rows.Skip(1).Select(Function(r) CInt(r("IdCatalog"))).ToArray())
        ' With no fields to show, the view cannot be built. Assert.Throws(Of Exception) passes
        ' only for exactly System.Exception, not a derived type.
        Assert.Throws(Of Exception)(Function() dal.GetSimpleTreeView(bookId, "IdCatalog", New List(Of CLS_BookTreeStructFieldInfo)))

        Dim moves As New DataTable()
        moves.Columns.Add("ParentField", GetType(Integer))
        moves.Columns.Add("RowId", GetType(Integer))
        ' Each row moves the record named in RowId under the record in ParentField. Here the banks
        ' entry is placed under cash.
        moves.Rows.Add(cashId, banksId)
        ' The moves run on the DAL's own database, whatever the global one is by then.
        Dim system As String = [GLOBAL].CONFIG.SystemConnectionString
        [GLOBAL].CONFIG.SystemConnectionString = [GLOBAL].CONFIG.PassConnectionString
        Try
            Assert.True(dal.UpdateTreeHierarchy(bookId, "IdCatalog", moves.Select()))
        Finally
            ' Restoring the connection string in Finally keeps later tests in the shared
            ' collection on the system database even if the move fails.
            [GLOBAL].CONFIG.SystemConnectionString = system
        End Try
        Assert.Equal(cashId, catalogo.GetEntityObject(banksId).IdCatalog)
        ' Only the moved row changes: cash keeps the original parent.
        Assert.Equal(parentId, catalogo.GetEntityObject(cashId).IdCatalog)

        cfg.Title = "Arbol"
        ' Update returns one affected row as a Long for this class.
        Assert.Equal(1L, dal.Update(cfg))
        ' The title is matched in lower case and as part of the text, together with
        ' AccountCaracterNumber 3. Only the updated configuration fits both criteria.
        Assert.Equal(cfgId, Assert.Single(dal.FindBy(New CLS_BookTreeStructCfgInfo With {.Title = "arbol", .AccountCaracterNumber = 3})).Id)
        ' ClearPreviousFields removes the field rows of the configuration. After that, FieldCfg
        ' reads back as Nothing rather than as an empty list.
        Assert.True(CLS_BookTreeStructFields.ClearPreviousFields(cfgId))
        Assert.Null(dal.GetEntityObject(cfgId).FieldCfg)
        ' Delete here returns a Boolean success flag instead of a row count.
        Assert.True(dal.Delete(otherId))
        Assert.Null(dal.GetEntityObject(otherId))
    End Sub

    <Fact>
    Public Sub BookTreeStructFields_InsertsReadsUpdatesAndFindsFields()
        ' TreeCfgId 9001 is just a grouping key here. These field rows are not tied to a stored
        ' configuration.
        Dim firstId As Integer = CLS_BookTreeStructFields.Insert(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = 9001, .FieldName = "Clave", .FieldDescription = "Clave de la cuenta", .Order = 1})
        Dim secondId As Integer = CLS_BookTreeStructFields.Insert(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = 9001, .FieldName = "Nombre", .FieldDescription = "Nombre", .Order = 2})
        Dim read As CLS_BookTreeStructFieldInfo = CLS_BookTreeStructFields.GetEntityObject(secondId)
        Assert.Equal({9001, 2}, {read.TreeCfgId, read.Order})
        read.FieldDescription = "Nombre de la cuenta"
        Assert.Equal(1L, CLS_BookTreeStructFields.Update(read))
        ' The description criterion matches as a case-insensitive fragment and combines with
        ' Order. For example, the first field's description also contains "de la cuenta", but its
        ' Order is 1, so only the second field matches.
        Assert.Equal(secondId, Assert.Single(CLS_BookTreeStructFields.FindBy(New CLS_BookTreeStructFieldInfo With {.FieldDescription = "DE LA CUENTA", .Order = 2})).Id)
        ' Both fields of the group come back in insertion order, so no sort is needed.
        Assert.Equal({firstId, secondId}, CLS_BookTreeStructFields.FindBy(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = 9001}).Select(Function(f) f.Id).ToArray())
        ' A group with no fields yields Nothing.
        Assert.Null(CLS_BookTreeStructFields.FindBy(New CLS_BookTreeStructFieldInfo With {.TreeCfgId = 9002}))
    End Sub

    <Fact>
    Public Sub CicloDeFirmas_InsertsReadsUpdatesDeletesAndRunsItsTerminalProcess()
        ' The process rows are written through the book engine. The id of the first one becomes
        ' the cycle's terminal process.
        Dim processId As Integer = AddRow("iProceso", "Clave", "FIN", "Descripción", "Cierre del ciclo")
        AddRow("iProceso", "Clave", "AUX", "Descripción", "Auxiliar")
        Dim dal As New CLS_CicloDeFirmasDAL()
        Dim firstId As Integer = dal.Insert(New CLS_CicloDeFirmasInfo With {.Clave = "CF1", .Nombre = "Compras", .Descripcion = "Firmas de compras", .BookId = 40, .PermitirCancelar = True, .ProcesoTerminalCiclo = processId, .ActivarFirmaLote = True, .ReporteLotes = 3})
        ' The second cycle sets neither the flags nor a terminal process, which supports the empty
        ' process lookup below.
        Dim secondId As Integer = dal.Insert(New CLS_CicloDeFirmasInfo With {.Clave = "CF2", .Nombre = "Ventas", .BookId = 41})

        Dim read As CLS_CicloDeFirmasInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"CF1", "Compras", "Firmas de compras"}, {read.Clave, read.Nombre, read.Descripcion})
        ' PermitirDescartar was never set and reads back False.
        Assert.Equal({True, False, True}, {read.PermitirCancelar, read.PermitirDescartar, read.ActivarFirmaLote})
        Assert.Equal({40, processId, 3}, {read.BookId, read.ProcesoTerminalCiclo, read.ReporteLotes})
        Assert.Equal(secondId, dal.GetEntityObject("CF2").Id)
        ' getEntityObjectByBookId returns a DataTable, and book 41 holds only the second cycle.
        Assert.Equal(secondId, CInt(Assert.Single(dal.getEntityObjectByBookId(41).Rows.Cast(Of DataRow)())("Id")))

        read.Nombre = "Compras nacionales"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("Compras nacionales", dal.GetEntityObject(firstId).Nombre)
        Assert.Equal(2, dal.GetSimpleHelpTable().Rows.Count)

        ' The process help table lists both process rows, whether or not a cycle uses them.
        Assert.Equal(2, dal.GetProcessHelpTable().Rows.Count)
        ' The process of a cycle is resolved through ProcesoTerminalCiclo. The first cycle points
        ' at the row whose Clave is FIN, and the second, which has none, gives an empty table.
        Assert.Equal("FIN", Assert.Single(dal.GetProcessHelpById(firstId).Rows.Cast(Of DataRow)())("Clave"))
        Assert.Empty(dal.GetProcessHelpById(secondId).Rows)

        Dim table As String = Functions.GetHeaderTableName(CLS_CicloDeFirmasDAL.BookName)
        ' A helper procedure updates the cycle row by NUM_DOC and returns @@ROWCOUNT. The
        ' terminal-process call can then be checked by its scalar result and by the changed
        ' ReporteLotes.
        DataAccess.SqlHelper.ExecuteNonQuery("CREATE PROCEDURE dbo.CierraCiclo16 @Id INT AS BEGIN UPDATE " & table & " SET Reportelotes = 99 WHERE NUM_DOC = @Id; SELECT @@ROWCOUNT END", [GLOBAL].CONFIG.SystemConnectionString)
        ' ExecuteProcedureTerminalCF runs the given statement and returns the scalar it produces,
        ' 1 for the one updated row.
        Assert.Equal(1, dal.ExecuteProcedureTerminalCF("EXEC dbo.CierraCiclo16 " & firstId))
        Assert.Equal(99, dal.GetEntityObject(firstId).ReporteLotes)
        ' Executing a procedure that does not exist gives 0 instead of an exception.
        Assert.Equal(0, dal.ExecuteProcedureTerminalCF("EXEC dbo.NoExiste16"))

        dal.Delete(secondId)
        ' After deletion the lookup by code returns Nothing.
        Assert.Null(dal.GetEntityObject("CF2"))
    End Sub

    <Fact>
    Public Sub ComplementaryTemplateControls_KeepTheirRelationsThroughAnUpdate()
        Dim dal As New CLS_ComplementaryTemplateControls()
        Dim id As Integer = dal.Insert(New CLS_ComplementaryTemplateControlInfo With {.ControlType = 2, .Name = "txtTotal", .Caption = "Total", .CoordX = 10, .CoordY = 20, .TemplateId = 5, .PageIndex = 1, .Height = 20, .Width = 80, .SourceType = 1, .SourceId = 3, .TabIndex = 4,
            .Relations = New List(Of CLS_ComplementaryTemplateControlRelationInfo) From {New CLS_ComplementaryTemplateControlRelationInfo("Importe", "TOTAL"), New CLS_ComplementaryTemplateControlRelationInfo("Cliente", "CLIENTE")}})
        ' The caption contains an apostrophe and is read back through FindBy at the end.
        Dim otherId As Integer = dal.Insert(New CLS_ComplementaryTemplateControlInfo With {.ControlType = 7, .Name = "lblNota", .Caption = "O'Brien", .TemplateId = 6})
        Assert.Equal(id + 1, otherId)

        Dim read As CLS_ComplementaryTemplateControlInfo = dal.GetEntityObject(id)
        Assert.Equal({"txtTotal", "Total"}, {read.Name, read.Caption})
        ' Coordinates and width are Short values, hence the S suffix. Integer literals would not
        ' compare equal here.
        Assert.Equal({10S, 20S, 80S}, {read.CoordX, read.CoordY, read.Width})
        Assert.Equal({"Importe", "Cliente"}, read.Relations.Select(Function(r) r.BookSourceField).ToArray())

        read.Caption = "Gran total"
        Assert.Equal(1, dal.Update(read))
        ' Updating an id that is not stored returns 0 affected rows.
        Assert.Equal(0, dal.Update(New CLS_ComplementaryTemplateControlInfo With {.Id = 999999, .Name = "nada"}))
        Assert.Equal("Gran total", dal.GetEntityObject(id).Caption)
        ' After the caption update, GetControlRelations still returns both relations in their
        ' original order, so Update does not lose them.
        Assert.Equal({"TOTAL", "CLIENTE"}, dal.GetControlRelations(id).Select(Function(r) r.TargetPrompt).ToArray())
        ' A control without relations yields Nothing, not an empty list.
        Assert.Null(dal.GetControlRelations(otherId))

        Assert.Equal("O'Brien", Assert.Single(dal.FindBy(New CLS_ComplementaryTemplateControlInfo With {.ControlType = 7})).Caption)
    End Sub

    <Fact>
    Public Sub ContactDirectoryConfig_ValidatesInsertsReadsUpdatesFindsAndDeletes()
        Dim dal As New CLS_ContactDirectoryConfigDAL()
        Dim firstId As Integer = dal.Insert(New CLS_ContactDirectoryConfigInfo With {.BookId = 12, .Code = "CLI", .Name = "Clientes", .Description = "Directorio de clientes", .IsPublic = True})
        Dim secondId As Integer = dal.Insert(New CLS_ContactDirectoryConfigInfo With {.BookId = 13, .Code = "PRV", .Name = "Proveedores"})
        Assert.Equal(firstId + 1, secondId)
        ' Inserting a second configuration with an existing Code raises exactly System.Exception,
        ' so codes must be unique.
        Assert.Throws(Of Exception)(Function() dal.Insert(New CLS_ContactDirectoryConfigInfo With {.BookId = 14, .Code = "CLI", .Name = "Otro"}))

        Dim read As CLS_ContactDirectoryConfigInfo = dal.GetDirectoryConfig(firstId)
        Assert.Equal({"CLI", "Clientes", "Directorio de clientes"}, {read.Code, read.Name, read.Description})
        Assert.True(read.IsPublic)
        Assert.Equal(secondId, dal.GetDirectoryConfig("PRV").Id)
        ' The stored configuration, read back unchanged, passes validation.
        Assert.True(dal.ConfigurationIsValid(read))
        ' This copy has the stored Id, Code and Name but leaves BookId at zero. Validation then
        ' throws instead of returning False.
        Assert.Throws(Of Exception)(Function() dal.ConfigurationIsValid(New CLS_ContactDirectoryConfigInfo With {.Id = firstId, .Code = "CLI", .Name = "Clientes"}))
        ' A new configuration that reuses the BookId of the stored one under another code is also
        ' rejected with an exception.
        Assert.Throws(Of Exception)(Function() dal.ConfigurationIsValid(New CLS_ContactDirectoryConfigInfo With {.BookId = 12, .Code = "NUEVO", .Name = "Nuevo"}))

        read.Name = "Clientes nacionales"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal(firstId, Assert.Single(dal.FindBy(New CLS_ContactDirectoryConfigInfo With {.Name = "Clientes nacionales"})).Id)
        ' The help table holds both configurations before the delete.
        Assert.Equal(2, dal.GetSimpleHelpTable().Rows.Count)

        Assert.Equal(1, dal.Delete(secondId))
        Assert.Null(dal.GetDirectoryConfig(secondId))
        ' GetId of a deleted code returns 0.
        Assert.Equal(0, dal.GetId("PRV"))
    End Sub

    <Fact>
    Public Sub DatabaseConnection_StoresProfilesWhoseConnectionStringOpensTheServer()
        ' The first profile points at the fixture's own host with working credentials, so its
        ' connection string can be opened below.
        Dim firstId As Integer = CLS_DatabaseConnection.Insert(New CLS_DatabaseConnectionInfo With {.DatabaseType = CLS_DatabaseConnectionInfo.eDatabaseType.SQL_Server, .Server = Fixture.HostName, .Database = "eBook", .UserName = "sa", .Password = "standin", .ProgramName = "Nomina", .ProgramSectionName = "Calculo"})
        ' DatabaseType is not set on the second profile. It is only read back and updated, never
        ' opened.
        Dim secondId As Integer = CLS_DatabaseConnection.Insert(New CLS_DatabaseConnectionInfo With {.Server = "otro", .Database = "Pass", .ProgramName = "Nomina", .ProgramSectionName = "Reportes"})
        Assert.Equal(firstId + 1, secondId)

        ' The instance overload looks up a profile by program name and section name. The Shared
        ' overload used later takes an id.
        Dim read As CLS_DatabaseConnectionInfo = New CLS_DatabaseConnection().GetEntityObject("Nomina", "Calculo")
        Assert.Equal(firstId, read.Id)
        Assert.Equal({"eBook", "sa", "standin"}, {read.Database, read.UserName, read.Password})
        ' Opening the connection proves that GetConnectionString produces a usable SQL Server
        ' string with the stored database selected.
        Using connection As New SqlConnection(CLS_DatabaseConnection.GetConnectionString(read))
            connection.Open()
            Assert.Equal("eBook", connection.Database)
        End Using

        Dim second As CLS_DatabaseConnectionInfo = CLS_DatabaseConnection.GetEntityObject(secondId)
        second.Server = "127.0.0.2"
        ' Update returns one affected row as a Long.
        Assert.Equal(1L, CLS_DatabaseConnection.Update(second))
        Assert.Equal("127.0.0.2", CLS_DatabaseConnection.GetEntityObject(secondId).Server)
        ' Both profiles share ProgramName, so both match. The ids are sorted before comparing.
        Assert.Equal({firstId, secondId}, CLS_DatabaseConnection.FindBy(New CLS_DatabaseConnectionInfo With {.ProgramName = "Nomina"}).Select(Function(c) c.Id).OrderBy(Function(i) i).ToArray())
        Assert.Equal(secondId, Assert.Single(CLS_DatabaseConnection.FindBy(New CLS_DatabaseConnectionInfo With {.Database = "Pass"})).Id)
        ' A Nothing profile raises exactly System.Exception, not a null-reference error.
        Assert.Throws(Of Exception)(Function() CLS_DatabaseConnection.GetConnectionString(Nothing))
    End Sub

    <Fact>
    Public Sub FirmaDelDocumento_FindsSignaturesByCycleDocumentAndGroup_AndAssemblesTriggerText()
        Dim dal As New CLS_FirmaDelDocumentoDAL()
        Dim signed As New Date(2026, 5, 6, 10, 0, 0)
        ' The first signature is in cycle 7, document 70, group 3, with GrupoOrden 2.
        Dim firstId As Integer = dal.Insert(New CLS_FirmaDelDocumentoInfo With {.Ciclo = 7, .DocId = 70, .GrupoFirmante = 3, .GrupoOrden = 2, .Iniciales = "AN", .FechaFirmado = signed, .FirmaEncriptada = "x1", .DocumentoBookId = 12})
        ' The second signature is in the same cycle and document, group 4, with GrupoOrden 1, and
        ' it is cancelled.
        Dim secondId As Integer = dal.Insert(New CLS_FirmaDelDocumentoInfo With {.Ciclo = 7, .DocId = 70, .GrupoFirmante = 4, .GrupoOrden = 1, .Iniciales = "LU", .Cancelada = True, .FechaCancelacion = signed})
        ' The third signature is in another cycle, 8, with the same document and group 3. It
        ' should appear only in the group lookup that spans cycles.
        Dim otherId As Integer = dal.Insert(New CLS_FirmaDelDocumentoInfo With {.Ciclo = 8, .DocId = 70, .GrupoFirmante = 3, .GrupoOrden = 1})

        Dim read As CLS_FirmaDelDocumentoInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"AN", "x1"}, {read.Iniciales, read.FirmaEncriptada})
        Assert.Equal(signed, read.FechaFirmado)
        Assert.False(read.Cancelada)
        Assert.True(dal.GetEntityObject(secondId).Cancelada)

        ' A small lambda that turns a result table's Id column into an array, reused by the
        ' lookups below.
        Dim ids = Function(t As DataTable) t.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("Id"))).ToArray()
        ' With 0 as the last argument, both signatures of cycle 7, document 70 return: the
        ' GrupoOrden 1 signature first, then GrupoOrden 2. The cycle-8 row is excluded.
        Assert.Equal({secondId, firstId}, ids(dal.getEntityObjectByIdDoc(7, 70, 0)))
        ' With 1 as the last argument, only the first, uncancelled signature is returned.
        Assert.Equal({firstId}, ids(dal.getEntityObjectByIdDoc(7, 70, 1)))
        Assert.Equal(2, dal.getEntityObjectByCicloDocumentoDataTable(7, 70).Rows.Count)
        ' This lookup returns the cancelled signature of the cycle and document.
        Assert.Equal(secondId, dal.getEntityObjectByCicloDocumentoCancelar(7, 70, 1).Id)
        Assert.Equal({firstId}, ids(dal.getEntityObjectsbyCicloGrupo(7, 3)))
        ' Looking up by group alone spans cycles and returns the group-3 signatures of cycles 7
        ' and 8.
        Assert.Equal({firstId, otherId}, ids(dal.GetEntityObjectByGrupo(3)).OrderBy(Function(i) i).ToArray())

        read.Iniciales = "ANA"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("ANA", dal.GetEntityObject(firstId).Iniciales)
        dal.Delete(otherId)
        ' DataTable.Select with an Id filter confirms the deleted row is gone from the group
        ' listing.
        Assert.Empty(dal.GetEntityObjectByGrupo(3).Select("Id = " & otherId))

        Dim cs As String = [GLOBAL].CONFIG.SystemConnectionString
        Dim header As String = "CREATE TRIGGER [dbo].[iTrigger] ON [dbo].[iTriggers] FOR INSERT,UPDATE AS"
        ' The lines form a stored trigger definition: header, declarations, SET lines, the
        ' statement split over two lines, and GO. Each line is one iTriggers row for trFirma.
        For Each line As String In {header, "DECLARE @a INT", "DECLARE @b INT", "SET @a = 1", "SET @b = 2", "UPDATE t SET c = @a ", "WHERE d = @b", "GO"}
            ' The line text is concatenated into the INSERT. This works only because none of these
            ' lines contains a single quote.
            DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO iTriggers (ObjectTable, TriggerName, Settings) VALUES ('trDOCUMENTO', 'trFirma', '" & line & "')", cs)
        Next
        DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO iTriggers_Config (TriggerTable) VALUES ('trDOCUMENTO')", cs)
        ' getTriggerData returns only the statement part, without the header, DECLARE and SET
        ' lines or GO.
        Assert.Equal("UPDATE t SET c = @a WHERE d = @b", dal.getTriggerData("trFirma"))
        ' For a trigger name without rows, the call gives back the header line, not an empty
        ' string.
        Assert.Equal(header, dal.getTriggerData("trNoExiste"))
        ' These checks run after one iTriggers_Config row was inserted. The default check gives
        ' True for 0 and False for 1.
        Assert.True(dal.ExistsBookTrigger(0))
        Assert.True(dal.ExistsDefaultTrigger_Config(0))
        Assert.False(dal.ExistsDefaultTrigger_Config(1))
    End Sub

    <Fact>
    Public Sub FirmasPorLote_GivesTheNextFolioAndMarksDocumentsOfABatch()
        Dim dal As New CLS_FirmasPorLoteDAL()
        ' With no batches stored, the next folio is 0.
        Assert.Equal(0, dal.GetNextFolio())
        Dim signed As New Date(2026, 6, 1)
        Dim batch As New CLS_FirmaPorLoteInfo With {.ClaveLote = "L1", .DescripcionLote = "Lote uno", .FechaFirmado = signed, .FolioLote = 1, .CicloFirmaId = 7, .Paso = 2}
        ' The details are kept on the batch and saved with it. The second detail is marked
        ' Devuelto.
        batch.Detalle.Add(New CLS_FirmasPorLoteDETInfo With {.IdDocumento = 70})
        batch.Detalle.Add(New CLS_FirmasPorLoteDETInfo With {.IdDocumento = 71, .Devuelto = True})
        Dim firstId As Integer = dal.Insert(batch)
        Dim secondId As Integer = dal.Insert(New CLS_FirmaPorLoteInfo With {.ClaveLote = "L2", .FechaFirmado = signed, .FolioLote = 2, .CicloFirmaId = 7, .Paso = 2})
        ' After batches with folios 1 and 2, GetNextFolio returns 2.
        Assert.Equal(2, dal.GetNextFolio())

        Dim read As CLS_FirmaPorLoteInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"L1", "Lote uno"}, {read.ClaveLote, read.DescripcionLote})
        Assert.Equal({1, 7, 2}, {read.FolioLote, read.CicloFirmaId, read.Paso})
        Assert.Equal({70, 71}, read.Detalle.Select(Function(d) d.IdDocumento).ToArray())
        ' Devuelto round-trips per detail, in insertion order.
        Assert.Equal({False, True}, read.Detalle.Select(Function(d) d.Devuelto).ToArray())

        read.DescripcionLote = "Lote revisado"
        Assert.Equal(1, dal.update(read))
        ' Updating the header keeps both detail rows.
        Assert.Equal(2, dal.GetEntityObject(firstId).Detalle.Count)

        ' The detail table name comes from the book name, so the test can adjust one detail row
        ' directly.
        Dim detail As String = New CLS_MAESTRA().GetDetailTableName(CLS_FirmasPorLoteDAL.BookName)
        Dim cs As String = [GLOBAL].CONFIG.SystemConnectionString
        ' Only the detail for document 70 is given cycle 7 and step 2. That is the row DeleteDET
        ' should act on.
        DataAccess.SqlHelper.ExecuteNonQuery("UPDATE " & detail & " SET CicloId = 7, Paso = 2 WHERE NUM_DOC = " & firstId & " AND IdDocumento = 70", cs)
        Assert.True(dal.DeleteDET(firstId, 7, 2))
        ' No detail has step 3, so DeleteDET returns False.
        Assert.False(dal.DeleteDET(firstId, 7, 3))
        ' The matched detail row still exists and its Estado is 2, so DeleteDET marks the row
        ' rather than removing it.
        Assert.Equal(2, CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT Estado FROM " & detail & " WHERE NUM_DOC = " & firstId & " AND IdDocumento = 70", cs)))

        dal.Delete(secondId)
        ' After the second batch is deleted, GetNextFolio returns 0 again. The help table below
        ' still lists the first batch.
        Assert.Equal(0, dal.GetNextFolio())
        Assert.Equal(firstId, CInt(Assert.Single(dal.GetSimpleHelpTable().Rows.Cast(Of DataRow)())("Id")))
    End Sub

    <Fact>
    Public Sub IntegradorConfig_InsertsReadsUpdatesAndReports()
        Dim dal As New CLS_IntegradorConfigDAL()
        Dim firstId As Integer = dal.Insert(New CLS_IntegradorConfigInfo With {.Clave = "INT1", .Nombre = "Ventas", .Descripcion = "Integrador de ventas", .BookId = 12, .UsarAgenda = True, .ShowEmailButton = True, .SysAdd = True})
        Dim secondId As Integer = dal.Insert(New CLS_IntegradorConfigInfo With {.Clave = "INT2", .Nombre = "Compras"})

        Dim read As CLS_IntegradorConfigInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"INT1", "Ventas", "Integrador de ventas"}, {read.Clave, read.Nombre, read.Descripcion})
        ' NoAdd was never set and reads back False next to the three flags that were set.
        Assert.Equal({True, True, True, False}, {read.UsarAgenda, read.ShowEmailButton, read.SysAdd, read.NoAdd})
        Assert.Equal(secondId, dal.GetEntityObject("INT2").Id)
        Assert.Equal(secondId, dal.GetId("INT2"))

        read.Clave = "VTA-1"
        ' Changing Clave through Update renames the configuration. Lookups by the old code then
        ' return Nothing.
        dal.Update(read)
        Assert.Equal(firstId, dal.GetEntityObject("VTA-1").Id)
        Assert.Null(dal.GetEntityObject("INT1"))

        Dim report As DataTable = dal.GetSimpleReport()
        ' The report lists configurations in insertion order, with the renamed one first.
        Assert.Equal({"VTA-1", "INT2"}, report.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Clave"))).ToArray())
        ' The book id is read from p_Bloques by the book's name, because the view query takes a
        ' numeric id.
        Dim bookId As Integer = CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT Cve_bloq FROM p_Bloques WHERE Nombre_bloq = 'iIntegradorConfig'", [GLOBAL].CONFIG.SystemConnectionString))
        Assert.Single(dal.GetViewTableIntegradorBook(bookId).Rows)
    End Sub

    <Fact>
    Public Sub IntegradorPestanas_InsertsReadsUpdatesFindsAndReportsTabs()
        Dim dal As New CLS_IntegradorPestanasDAL()
        ' RelationType is set by casting 1 to the enum, so only the numeric value is relied on.
        Dim firstId As Integer = dal.Insert(New CLS_IntegradorPestanasInfo With {.IdConfiguracion = 500, .BookId = 12, .PageName = "Clientes", .PageDescription = "Datos del cliente", .RelationFieldName = "IdCliente", .RelationType = CType(1, CLS_IntegradorPestanasInfo.eRelationType), .OrderIndex = 2})
        Dim secondId As Integer = dal.Insert(New CLS_IntegradorPestanasInfo With {.IdConfiguracion = 500, .BookId = 13, .PageName = "Pedidos", .OrderIndex = 1})

        Dim read As CLS_IntegradorPestanasInfo = dal.GetEntityObject(firstId)
        Assert.Equal({"Clientes", "Datos del cliente", "IdCliente"}, {read.PageName, read.PageDescription, read.RelationFieldName})
        Assert.Equal(1, CInt(read.RelationType))
        ' A tab is found by configuration id and page name. The same name under another
        ' configuration gives 0.
        Assert.Equal(secondId, dal.GetTabId_ByIntregadorIdAndTabName(500, "Pedidos"))
        Assert.Equal(0, dal.GetTabId_ByIntregadorIdAndTabName(501, "Pedidos"))

        read.PageDescription = "Cliente"
        dal.Update(read)
        Assert.Equal("Cliente", dal.GetEntityObject(firstId).PageDescription)
        ' FindBy with the relation type alone matches only the first tab, since the second left it
        ' unset.
        Assert.Equal(firstId, Assert.Single(dal.FindBy(New CLS_IntegradorPestanasInfo With {.RelationType = CType(1, CLS_IntegradorPestanasInfo.eRelationType)})).Id)

        ' The report lists the tab with OrderIndex 1 before the one with OrderIndex 2, so it is
        ' ordered by OrderIndex and not by id.
        Assert.Equal({secondId, firstId}, dal.GetSimpleReport().Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("IDPESTANA"))).ToArray())
        Assert.Equal(2, dal.GetSimpleReportByIdConfig(500).Rows.Count)
        ' A configuration id without tabs gives an empty table, not Nothing.
        Assert.Empty(dal.GetSimpleReportByIdConfig(501).Rows)
    End Sub

    <Fact>
    Public Sub Matricula_GivesConsecutiveFolios_AndItsScriptReturnsTheFolioAsPolizaRunsIt()
        Dim dal As New CLS_MatriculaDal()
        ' Series A starts with NextFol 10, and the folio calls below count up from there.
        Dim firstId As Integer = dal.Insert(New CLS_MatriculaInfo With {.Serie = "A", .Descripcion = "Serie A", .NextFol = 10})
        Dim secondId As Integer = dal.Insert(New CLS_MatriculaInfo With {.Serie = "B", .Descripcion = "Serie B", .NextFol = 1})
        Assert.Equal("Serie A", dal.GetMatriculas(firstId).Descripcion)
        Dim second As CLS_MatriculaInfo = dal.GetMatriculas("B")
        Assert.Equal(secondId, second.Id)
        second.Descripcion = "Serie de notas"
        ' Update returns one affected row.
        Assert.Equal(1, dal.Update(second))
        Assert.Equal("Serie de notas", dal.GetMatriculas(secondId).Descripcion)

        Dim cs As String = [GLOBAL].CONFIG.SystemConnectionString
        ' A current user is set because the folio calls record the user's initials. The Finally
        ' block clears it so other tests do not inherit it.
        [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "ana", .Iniciales = "AN"}
        Try
            ' GetFolio only reads. Calling it twice in a row would return 10 both times.
            Assert.Equal(10, dal.GetFolio("A"))
            ' Running the script returns the current folio, 10, and advances the stored value. The
            ' following GetFolio reads 11.
            Assert.Equal(10, CInt(DataAccess.SqlHelper.ExecuteScalar(dal.GetOrCreateFolioScript("A"), cs)))
            Assert.Equal(11, dal.GetFolio("A"))
            Assert.Equal(11, CInt(DataAccess.SqlHelper.ExecuteScalar(dal.GetOrCreateFolioScript("A"), cs)))
            Assert.Equal(12, dal.GetFolio("A"))
            ' UpdateFol advances the series by one, from 12 to 13.
            dal.UpdateFol("A")
            Assert.Equal(13, dal.GetFolio("A"))
            ' Two trace rows for series A carry the initials of the user set above.
            Assert.Equal(2, CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM trazabilidad WHERE Serie = 'A' AND Usua = 'AN'", cs)))

            ' The series is given as a query text, and the script and GetFolio work with it in the
            ' same way as with a plain series code.
            Dim polizaSerie As String = "select TOP 1 [Folio] from _matriculacontable where IdCapturaContable = 3 AND AñoProceso = 26 AND MesProceso = 04 "
            ' The script returns 2 and then GetFolio reads 3, the same advance by one seen for
            ' series A.
            Assert.Equal(2, CInt(DataAccess.SqlHelper.ExecuteScalar(dal.GetOrCreateFolioScript(polizaSerie), cs)))
            Assert.Equal(3, dal.GetFolio(polizaSerie))
        Finally
            [GLOBAL].gUsuario = Nothing
        End Try
        ' A series that was never inserted gives folio 0.
        Assert.Equal(0, dal.GetFolio("Z"))
    End Sub

End Class

' InternalBooks (workflow steps, posting configurations, parameters, satellite products,
' schedules, traffic lights, template filters and pages, SQL triggers, file layouts).
<Collection("StandIn")>
Public Class InternalBooksIITests

    ''' <summary>
    ''' Injected by the shared collection. Tests in this class use the system connection string
    ''' directly rather than through the fixture.
    ''' </summary>
    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    ''' <summary>Book fields from name/value pairs: text as Texto, anything else as Numero.</summary>
    Private Shared Function BookFields(ParamArray pairs As Object()) As List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
        ' Pairs must alternate name and value. An odd count makes pairs(k + 1) run past the end
        ' and throw.
        Dim list As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
        For k = 0 To pairs.Length - 1 Step 2
            ' Texto is used for a String value and Numero for anything else, so numeric ids and
            ' step numbers stay numeric.
            list.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(CStr(pairs(k)), pairs(k + 1), If(TypeOf pairs(k + 1) Is String, ModEnums.FieldType.Texto, ModEnums.FieldType.Numero)))
        Next
        Return list
    End Function

    Private Shared Function SystemScalar(ByVal Sql As String) As Object
        ' Runs one statement on the system database and returns the first column of the first row.
        ' Tests also use it for DDL, where the result is ignored.
        Return DataAccess.SqlHelper.ExecuteScalar(Sql, [GLOBAL].CONFIG.SystemConnectionString)
    End Function

    <Fact>
    Public Sub ELayout_OneLayoutWithTwoFieldsAndAValidation_ReadBackThroughAllThree()
        Dim layouts As New CLS_eLayoutConfig_DAL()
        Dim fields As New CLS_eLayoutFieldConfig_DAL()
        Dim validations As New CLS_eLayoutFieldValidation_DAL()
        ' The layout sets the file extension, separators and end-of-line text so that each one is
        ' checked on read-back.
        Dim layoutId As Integer = layouts.Insert(New CLS_eLayoutConfig_Info With {.Name = "Nomina", .Description = "Layout de nomina", .FileExtention = "csv", .SeparationType = 1, .Separator = ",", .EndLine = "CRLF", .DecimalSeparator = "."})
        ' A second layout shows that the ids differ. Its fields are never read.
        Dim otherLayoutId As Integer = layouts.Insert(New CLS_eLayoutConfig_Info With {.Name = "Bancos", .SeparationType = 2})
        Assert.NotEqual(layoutId, otherLayoutId)
        ' Fields point at their layout through eLayoutBookConfigId. Validations point at a field
        ' through eLayoutFieldConfigId.
        Dim rfcId As Integer = fields.Insert(New CLS_eLayoutFieldConfig_Info With {.eLayoutBookConfigId = layoutId, .FieldName = "RFC", .ValueIndex = 1, .ValueLenght = 13, .IsMandatory = True})
        Dim amountId As Integer = fields.Insert(New CLS_eLayoutFieldConfig_Info With {.eLayoutBookConfigId = layoutId, .FieldName = "Importe", .ValueIndex = 2, .ValueLenght = 12})
        ' LevelRisk is a Double, so 2.5 keeps its fraction through the round trip.
        Dim validationId As Integer = validations.Insert(New CLS_eLayoutFieldValidation_Info With {.eLayoutFieldConfigId = rfcId, .LevelRisk = 2.5, .MessageAlert = "RFC invalido", .ComparatorType = 3, .ComparatorValue = "13", .Regex = "^[A-Z]{4}\d{6}"})

        Dim layout As CLS_eLayoutConfig_Info = layouts.GetEntityObject(layoutId)
        Assert.Equal({"Nomina", "csv", ",", "CRLF", "."}, {layout.Name, layout.FileExtention, layout.Separator, layout.EndLine, layout.DecimalSeparator})
        Assert.Equal(1, layout.SeparationType)
        Dim rfc As CLS_eLayoutFieldConfig_Info = fields.GetEntityObject(rfcId)
        Assert.Equal({layoutId, 1, 13}, {rfc.eLayoutBookConfigId, rfc.ValueIndex, rfc.ValueLenght})
        Assert.True(rfc.IsMandatory)
        ' IsMandatory was not set on the amount field and reads back False.
        Assert.False(fields.GetEntityObject(amountId).IsMandatory)
        Dim validation As CLS_eLayoutFieldValidation_Info = validations.GetEntityObject(validationId)
        Assert.Equal(rfcId, validation.eLayoutFieldConfigId)
        Assert.Equal(2.5, validation.LevelRisk)
        Assert.Equal({"RFC invalido", "13", "^[A-Z]{4}\d{6}"}, {validation.MessageAlert, validation.ComparatorValue, validation.Regex})

        layout.Description = "Layout de nomina quincenal"
        Assert.Equal(1, layouts.Update(layout))
        Assert.Equal("Layout de nomina quincenal", layouts.GetEntityObject(layoutId).Description)
        rfc.ValueLenght = 12
        Assert.Equal(1, fields.Update(rfc))
        Assert.Equal(12, fields.GetEntityObject(rfcId).ValueLenght)
        validation.ComparatorType = 4
        Assert.Equal(1, validations.Update(validation))
        Assert.Equal(4, validations.GetEntityObject(validationId).ComparatorType)
        ' A validation id that does not exist yields Nothing.
        Assert.Null(validations.GetEntityObject(999999))
        ' Updating the field and validation rows does not change the layout's name.
        Assert.Equal("Nomina", layouts.GetEntityObject(layoutId).Name)
    End Sub

    <Fact>
    Public Sub ELayout_ANothingLayout_IsRefused()
        ' Call New makes the Insert call a statement inside a Sub lambda. A Nothing layout raises
        ' exactly System.Exception.
        Dim ex = Assert.Throws(Of Exception)(Sub() Call New CLS_eLayoutConfig_DAL().Insert(Nothing))
        ' The message text contains Nulo, so callers can tell this refusal apart.
        Assert.Contains("Nulo", ex.Message)
    End Sub

    <Fact>
    Public Sub SemaphoreConfig_InsertsReadsUpdatesFindsAndDeletes_WithItsFilterColours()
        Dim dal As New CLS_SemaphoreConfigDAL()
        Dim firstId As Integer = dal.Insert(New CLS_SemaphoreConfigInfo With {.Code = "SEM1", .Name = "Cobranza", .ScheduleId = 3, .WorkspaceId = 4, .GreenFilterId = 11, .YellowFilterId = 12, .RedFilterId = 13, .DescriptionGreen = "Al corriente", .UsarAgenda = True})
        ' Only the green filter is set here. FindBy by GreenFilterId finds the configuration
        ' later.
        Dim secondId As Integer = dal.Insert(New CLS_SemaphoreConfigInfo With {.Code = "SEM2", .Name = "Pagos", .GreenFilterId = 21})
        Assert.Equal(firstId, dal.GetId("SEM1"))
        Assert.Equal(secondId, dal.GetId("SEM2"))
        ' An unknown code gives 0 instead of throwing.
        Assert.Equal(0, dal.GetId("NOEXISTE"))

        Dim read As CLS_SemaphoreConfigInfo = dal.GetEntityObject(firstId)
        Assert.Equal({4, 11, 12, 13}, {read.WorkspaceId, read.GreenFilterId, read.YellowFilterId, read.RedFilterId})
        Assert.Equal({"SEM1", "Cobranza", "Al corriente"}, {read.Code, read.Name, read.DescriptionGreen})
        Assert.True(read.UsarAgenda)

        read.Name = "Cobranza vencida"
        dal.Update(read)
        Dim updated As CLS_SemaphoreConfigInfo = dal.GetEntityObject("SEM1")
        Assert.Equal("Cobranza vencida", updated.Name)
        ' Updating Name leaves RedFilterId as stored.
        Assert.Equal(13, updated.RedFilterId)
        Assert.Equal(secondId, Assert.Single(dal.FindBy(New CLS_SemaphoreConfigInfo With {.GreenFilterId = 21})).Id)

        Assert.Equal(1, dal.Delete(secondId))
        Assert.Equal(0, dal.GetId("SEM2"))
    End Sub

    <Fact>
    Public Sub Policy_InsertsReadsUpdates_AndGivesConsecutiveGroupFolios_AndKeepsAnActiveStatus()
        Dim dal As New CLS_PolicyDAL()
        Dim firstId As Integer = dal.Insert(New CLS_PolicyConfigInfo With {.Code = "POL1", .Name = "Polizas de ingresos", .ActualFolio = 41, .BookId = 7, .Status = CLS_PolicyConfigInfo.eStatus.Activo, .TemplateId = 2, .AccountingSystemId = 3})
        ' Status is not set here and reads back as Inactivo.
        Dim secondId As Integer = dal.Insert(New CLS_PolicyConfigInfo With {.Code = "POL2", .Name = "Polizas de egresos"})
        Assert.NotEqual(firstId, secondId)

        Dim read As CLS_PolicyConfigInfo = dal.GetPolicyInfo(firstId)
        Assert.Equal(CLS_PolicyConfigInfo.eStatus.Activo, read.Status)
        Assert.Equal({"POL1", "Polizas de ingresos"}, {read.Code, read.Name})
        Assert.Equal({7, 2, 3}, {read.BookId, read.TemplateId, read.AccountingSystemId})
        Assert.Equal(CLS_PolicyConfigInfo.eStatus.Inactivo, dal.GetPolicyInfo("POL2").Status)

        ' Each call advances ActualFolio by one and returns the new value: 41 gives 42, then 43.
        Assert.Equal(42, dal.GetNextGroupFolio(firstId))
        Assert.Equal(43, dal.GetNextGroupFolio(firstId))
        read = dal.GetPolicyInfo(firstId)
        ' The stored ActualFolio is 43, a Long, so the folio calls persist their increment.
        Assert.Equal(43L, read.ActualFolio)
        read.Name = "Ingresos"
        read.Status = CLS_PolicyConfigInfo.eStatus.Inactivo
        Assert.Equal(1L, dal.Update(read))
        Assert.Equal(CLS_PolicyConfigInfo.eStatus.Inactivo, dal.GetPolicyInfo("POL1").Status)
        Assert.Equal("Ingresos", dal.GetPolicyInfo(firstId).Name)
        Assert.Null(dal.GetPolicyInfo("NOEXISTE"))
    End Sub

    <Fact>
    Public Sub PolicyFieldConfig_ReadsTheFieldsOfAConfiguration_UpdatesAndClearsThem()
        Dim dal As New CLS_PolicyFieldConfigDAL()
        ' FieldType and SectionType are plain strings here. The next insert uses the cSectionType
        ' constant instead.
        Dim chargeId As Integer = dal.Insert(New CLS_PolicyFieldConfigInfo With {.ConfigurationId = 133, .FieldName = "CARGO", .FieldType = "Numero", .SectionType = "Detail", .IsCharge = True})
        dal.Insert(New CLS_PolicyFieldConfigInfo With {.ConfigurationId = 133, .FieldName = "GRUPO", .SectionType = CLS_PolicyFieldConfigInfo.cSectionType.GroupInfo, .IsGroup = True, .IsIdCaptura = True})
        ' A field of another configuration, 134, which must survive the ClearFields of 133.
        dal.Insert(New CLS_PolicyFieldConfigInfo With {.ConfigurationId = 134, .FieldName = "OTRO"})

        ' The configuration id is passed as text. The field names are sorted because the return
        ' order is not relied on.
        Dim fields As List(Of CLS_PolicyFieldConfigInfo) = dal.GetFieldsConfiguration("133")
        Assert.Equal({"CARGO", "GRUPO"}, fields.Select(Function(f) f.FieldName).OrderBy(Function(n) n).ToArray())
        Dim charge As CLS_PolicyFieldConfigInfo = fields.Single(Function(f) f.Id = chargeId)
        Assert.True(charge.IsCharge)
        Assert.False(charge.IsCredit)
        Assert.True(fields.Single(Function(f) f.FieldName = "GRUPO").IsIdCaptura)

        charge.IsCredit = True
        ' Update returns one affected row as a Long.
        Assert.Equal(1L, dal.Update(charge))
        Assert.True(dal.GetFieldsConfiguration("133").Single(Function(f) f.Id = chargeId).IsCredit)
        ' ClearFields removes only the fields of configuration 133.
        Assert.True(dal.ClearFields(133))
        ' A configuration whose fields were cleared yields an empty list. An id that never had
        ' fields, such as "0", yields Nothing.
        Assert.Empty(dal.GetFieldsConfiguration("133"))
        Assert.Single(dal.GetFieldsConfiguration("134"))
        Assert.Null(dal.GetFieldsConfiguration("0"))
    End Sub

    <Fact>
    Public Sub TemplateHdrPage_TwoPagesOfATemplate_InsertReadUpdateAndFind()
        Dim firstId As Integer = CLS_Template_HDR_Page.Insert(New CLS_TemplateHeaderPageInfo With {.TemplateId = 145, .Name = "Generales", .Description = "Pagina 1", .Order = 1})
        Dim secondId As Integer = CLS_Template_HDR_Page.Insert(New CLS_TemplateHeaderPageInfo With {.TemplateId = 145, .Name = "Importes", .Description = "Pagina 2", .Order = 2})
        Dim read As CLS_TemplateHeaderPageInfo = CLS_Template_HDR_Page.GetEntityObject(secondId)
        Assert.Equal({"Importes", "Pagina 2"}, {read.Name, read.Description})
        ' The read-back also fills Id with the requested id.
        Assert.Equal({145, 2, secondId}, {read.TemplateId, read.Order, read.Id})

        read.Name = "Importes y saldos"
        ' The Update result is not checked. The re-read proves the new name.
        CLS_Template_HDR_Page.Update(read)
        Assert.Equal("Importes y saldos", CLS_Template_HDR_Page.GetEntityObject(secondId).Name)
        Dim pages As List(Of CLS_TemplateHeaderPageInfo) = CLS_Template_HDR_Page.FindBy(New CLS_TemplateHeaderPageInfo With {.TemplateId = 145})
        ' FindBy by template returns both pages in insertion order.
        Assert.Equal({firstId, secondId}, pages.Select(Function(pg) pg.Id).ToArray())
        Assert.Equal(firstId, Assert.Single(CLS_Template_HDR_Page.FindBy(New CLS_TemplateHeaderPageInfo With {.Name = "Generales"})).Id)
        Assert.Null(CLS_Template_HDR_Page.GetEntityObject(999999))
    End Sub

    <Fact>
    Public Sub ProgramParameters_TheParametersOfAProcedure()
        Dim dal As New CLS_ProgramParametersDAL()
        ' The first parameter is mandatory and has a help id.
        Dim dateId As Integer = dal.Insert(New CLS_ProgramParametersInfo With {.ProcedureId = 138, .Name = "@FechaInicial", .Description = "Fecha inicial", .FieldType = "Fecha", .Mandatory = True, .Read_Only = False, .IdHelp = 4})
        ' The second parameter is read-only and has a default value. Mandatory is left unset.
        Dim bookId As Integer = dal.Insert(New CLS_ProgramParametersInfo With {.ProcedureId = 138, .Name = "@Libro", .FieldType = "Numero", .Read_Only = True, .DefaultValue = "5"})
        dal.Insert(New CLS_ProgramParametersInfo With {.ProcedureId = 139, .Name = "@Otro"})

        ' Only the parameters of procedure 138 are listed, in insertion order.
        Assert.Equal({dateId, bookId}, dal.GetEntityObjectsList(138).Select(Function(pp) pp.Id).ToArray())
        ' This overload finds a parameter by name within a procedure. The single-argument Integer
        ' overload finds it by id.
        Dim read As CLS_ProgramParametersInfo = dal.GetEntityObjects("@Libro", 138)
        Assert.Equal(bookId, read.Id)
        Assert.True(read.Read_Only)
        Assert.False(read.Mandatory)
        Assert.True(dal.GetEntityObjects(dateId).Mandatory)
        read.DefaultValue = "6"
        dal.Update(read)
        Assert.Equal("6", dal.GetEntityObjects(bookId).DefaultValue)
        ' The help table spans all procedures and so counts three rows.
        Assert.Equal(3, dal.GetSimpleTableHelp().Rows.Count)
        Assert.Equal(1, dal.Delete(bookId))
        ' A second Delete of the same id removes nothing and returns 0.
        Assert.Equal(0, dal.Delete(bookId))
        Assert.Equal({dateId}, dal.GetEntityObjectsList(138).Select(Function(pp) pp.Id).ToArray())
    End Sub

    <Fact>
    Public Sub ScheduleUserBookConfiguration_InsertsReadsAndUpdatesTheDisplaySettings()
        Dim dal As New CLS_ScheduleUserBookConfigurationDAL()
        ' Before any insert there is no configuration, and GetEntityObject returns Nothing. The
        ' class keeps one configuration record.
        Assert.Null(dal.GetEntityObject())
        dal.Insert(New CLS_ScheduleUserConfigurationInfo With {.InitialHour = "08:00", .FinalHour = "18:00", .Interval = 30, .AnticipationDays = 2, .ViewExpiredActivities = True, .BackgroundColor = System.Drawing.Color.Red, .TextFinalizadoColor = System.Drawing.Color.FromArgb(10, 20, 30), .GroupType = 1, .ActiveViewType = 2})
        Dim read As CLS_ScheduleUserConfigurationInfo = dal.GetEntityObject()
        Assert.Equal({"08:00", "18:00"}, {read.InitialHour, read.FinalHour})
        Assert.Equal({30, 2, 1, 2}, {read.Interval, read.AnticipationDays, read.GroupType, read.ActiveViewType})
        Assert.True(read.ViewExpiredActivities)
        ' Colors are compared through ToArgb, because Color equality also compares the known-color
        ' name. A read-back red with the right value would not equal Color.Red.
        Assert.Equal(System.Drawing.Color.Red.ToArgb(), read.BackgroundColor.ToArgb())
        Assert.Equal(System.Drawing.Color.FromArgb(10, 20, 30).ToArgb(), read.TextFinalizadoColor.ToArgb())

        read.FinalHour = "20:00"
        read.Interval = 15
        Assert.Equal(1, dal.Update(read))
        ' GetEntityObject is called again, so the assertions below read stored values and not the
        ' edited object.
        read = dal.GetEntityObject()
        Assert.Equal("20:00", read.FinalHour)
        Assert.Equal(15, read.Interval)
    End Sub

    <Fact>
    Public Sub PasosFlujo_ACycleOfTwoStepsWithItsSignerGroups()
        Dim dal As New CLS_PasosFlujoDeTrabajoDAL()
        ' The review step is DigitalizaParaFirmar. The sign step is not, which decides the
        ' permission checks below.
        Dim reviewId As Integer = dal.Insert(New CLS_PasosFlujoDeTrabajoInfo With {.IdCiclo = 131, .ClavePaso = "REV", .Nombre = "Revision", .OrdenDelPaso = 1, .DigitalizaParaFirmar = True})
        Dim signId As Integer = dal.Insert(New CLS_PasosFlujoDeTrabajoInfo With {.IdCiclo = 131, .ClavePaso = "FIR", .Nombre = "Firma", .OrdenDelPaso = 2, .PermiteImportarDocto = True})
        ' Signer rows link the cycle to a step by its code. The id of the review row is the filter
        ' id used later.
        Dim reviewSigners As Integer = Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModPModuleBase.GrupoFirmantes, BookFields("CicloId", 131, "PasoFlujoTrabajo", "REV", "Firmante", 1))
        Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModPModuleBase.GrupoFirmantes, BookFields("CicloId", 131, "PasoFlujoTrabajo", "FIR", "Firmante", 1))
        ' Each group belongs to the cycle and to a step code. Group ids feed the membership and
        ' permission checks.
        Dim reviewGroup As Integer = Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModGrupos, BookFields("CicloId", 131, "ClavePaso", "REV", "Nombre", "Revisores"))
        Dim signGroup As Integer = Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModGrupos, BookFields("CicloId", 131, "ClavePaso", "FIR", "Nombre", "Firmantes"))
        ' The user is inserted directly and SCOPE_IDENTITY returns the new id for the group
        ' memberships.
        Dim userId As Integer = CInt(SystemScalar("INSERT INTO Usuarios (Iniciales) VALUES ('JPR'); SELECT SCOPE_IDENTITY()"))
        ' The same user joins both groups, so the lookup by initials returns two groups.
        Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModGruposUsuarios, BookFields("IdGrupo", reviewGroup, "IdUsuario", userId))
        Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModGruposUsuarios, BookFields("IdGrupo", signGroup, "IdUsuario", userId))

        Dim step1 As DataRow = dal.GetEntityObject_dt(reviewId).Rows(0)
        Assert.Equal("Revision", step1("Nombre"))
        ' GetEntityObject_dr maps a raw row from GetEntityObject_dt to an entity.
        Assert.True(dal.GetEntityObject_dr(step1).DigitalizaParaFirmar)
        ' Looks up a step by its order within the cycle. Order 2 is the sign step.
        Dim signStep As CLS_PasosFlujoDeTrabajoInfo = dal.GetEntityObjectByOrdenPaso(2, 131)
        Assert.Equal({signId, 131}, {signStep.Id, signStep.IdCiclo})
        Assert.True(signStep.PermiteImportarDocto)
        signStep.Nombre = "Firma final"
        dal.Update(signStep)
        Assert.Equal("Firma final", dal.GetEntityObjectByOrdenPaso(2, 131).Nombre)

        ' Filtering by cycle and the review signer row returns only the REV step.
        Dim filtered As DataTable = dal.GetFilterByID(131, reviewSigners)
        Assert.Equal("REV", Assert.Single(filtered.Rows.Cast(Of DataRow)())("ClavePaso"))
        ' The help table lists the cycle's steps by code. FIR comes before REV, as asserted.
        Assert.Equal({"FIR", "REV"}, dal.GetFilterSimpleHelpTable(131).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ClavePaso"))).ToArray())
        Assert.Equal({"Firmantes", "Revisores"}, dal.GetGruposUsuario("JPR", 131).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Nombre"))).OrderBy(Function(n) n).ToArray())
        ' Initials without memberships give Nothing, not an empty table.
        Assert.Null(dal.GetGruposUsuario("XXX", 131))
        ' Digitising is allowed for the group of the REV step, which has DigitalizaParaFirmar, and
        ' denied for the FIR step's group.
        Assert.True(dal.GetPermisoFirmaDigit(131, reviewGroup))
        Assert.False(dal.GetPermisoFirmaDigit(131, signGroup))
        ' An Expedientes table is created with one file for document 500 at step REV of cycle 131,
        ' for the validation that follows.
        SystemScalar("CREATE TABLE Expedientes (Documento int, ciclo int, idCiclo int, ClavePaso nvarchar(50)); INSERT INTO Expedientes VALUES (500, 131, 131, 'REV')")
        ' Document 500 is at step REV, so the review group validates and the sign group does not.
        Assert.True(dal.ValidateDigitGruposUsuario(131, reviewGroup, 500))
        Assert.False(dal.ValidateDigitGruposUsuario(131, signGroup, 500))

        Assert.Equal(1, dal.Delete(signId))
        ' After deletion the DataTable lookup returns Nothing.
        Assert.Null(dal.GetEntityObject_dt(signId))
    End Sub

    <Fact>
    Public Sub ProductoSatellite_ProjectProducts_InsertReadUpdateVersionListAndDelete()
        Dim dal As New CLS_ProductoSatelliteDAL()
        Dim reportsId As Integer = dal.Insert(New CLS_ProductoSatelliteInfo With {.Name = "Reportes", .Version = "1.0", .Description = "Reportes contables", .URL = "http://host/rep", .ExeFile = "rep.exe", .Icon = "rep.ico"})
        ' The second product sets only name and version, and it is the one found by name and then
        ' deleted.
        Dim payrollId As Integer = dal.Insert(New CLS_ProductoSatelliteInfo With {.Name = "Nomina", .Version = "2.1"})
        Dim read As CLS_ProductoSatelliteInfo = dal.GetEntityObject(reportsId)
        Assert.Equal({"Reportes", "1.0", "Reportes contables", "http://host/rep", "rep.exe", "rep.ico"}, {read.Name, read.Version, read.Description, read.URL, read.ExeFile, read.Icon})
        Assert.Equal(payrollId, dal.GetEntityObjectByName("Nomina").Id)

        read.Description = "Reportes financieros"
        ' The Update result is not asserted. The re-read after UpdateVersion shows the description
        ' was kept.
        dal.Update(read)
        ' UpdateVersion changes the version and returns 1. It leaves the description written by
        ' the previous Update in place.
        Assert.Equal(1, dal.UpdateVersion(New CLS_ProductoSatelliteInfo With {.Id = reportsId, .Name = "Reportes", .Version = "1.1"}))
        read = dal.GetEntityObject(reportsId)
        Assert.Equal({"1.1", "Reportes financieros"}, {read.Version, read.Description})
        ' GetProductos returns both products in insertion order.
        Assert.Equal({reportsId, payrollId}, dal.GetProductos().Select(Function(pr) pr.Id).ToArray())
        dal.Delete(payrollId)
        Assert.Null(dal.GetEntityObject(payrollId))
        Assert.Null(dal.GetEntityObjectByName("Nomina"))
    End Sub

    ''' <summary>What SaveBitacora reads from the status it is given (late bound).</summary>
    Public Class SatelliteStatus
        ''' <summary>
        ''' The properties are public because SaveBitacora reads them by late binding. An object
        ''' without them makes the call fail.
        ''' </summary>
        Public Property InstallationDate As Date
        Public Property Codigo As String
        Public Property Tabla As String
        Public Property RecordId As String
        Public Property Action As String
        Public Property Observacion As String
    End Class

    <Fact>
    Public Sub ProductoSatellite_CentralProducts_InsertUpdateReadWithTheInstallationDates_AndTheAuditLog()
        Dim dal As New CLS_ProductoSatelliteDAL()
        Dim license As String = [GLOBAL].CONFIG.LicenseSerial
        Dim project As String = [GLOBAL].CONFIG.ProjectCode
        ' The central-database insert takes the project code and the license serial and returns
        ' ids one apart per insert.
        Dim firstId As Integer = dal.InsertInDbMinetra(New CLS_ProductoSatelliteInfo With {.Name = "Tablero", .Version = "3.0", .ExeFile = "tab.exe", .ExpirationDate = New Date(2027, 6, 30)}, project, license)
        Dim secondId As Integer = dal.InsertInDbMinetra(New CLS_ProductoSatelliteInfo With {.Name = "Timbrado", .Version = "1.0"}, project, license)
        Assert.Equal(firstId + 1, secondId)
        ' The installation row in ProductosProyecto carries its own expiration and installation
        ' dates. The read-back takes its dates from this row.
        DataAccess.SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO ProductosProyecto (id_ProductoSatelite, id_Instalacion, ExpirationDate, InstallationDate) VALUES ({0}, '{1}', '20271231', '20260101')", firstId, project), [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)

        Dim read As CLS_ProductoSatelliteInfo = dal.GetEntityObjectByName("Tablero", project)
        Assert.Equal({"Tablero", "3.0", "tab.exe"}, {read.Name, read.Version, read.ExeFile})
        ' The expiration date read back is the one from ProductosProyecto, not the one given at
        ' insert.
        Assert.Equal({New Date(2027, 12, 31), New Date(2026, 1, 1)}, {read.ExpirationDate, read.InstallationDate})
        read.Version = "3.1"
        ' License is copied onto the entity before UpdateInDbMinetra.
        read.License = license
        dal.UpdateInDbMinetra(read, project, license)
        Assert.Equal("3.1", dal.GetEntityObjectByName("Tablero", project).Version)
        ' GetEntityObjectRow returns a raw DataRow whose Version column shows the update.
        Assert.Equal("3.1", CStr(dal.GetEntityObjectRow(firstId)("Version")))
        ' The product table exposes names in the LShortName column, listed in insertion order.
        Assert.Equal({"Tablero", "Timbrado"}, dal.GetProductosTable().Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("LShortName"))).ToArray())
        dal.DeleteInDbMinetra(secondId)
        Assert.Null(dal.GetEntityObjectByName("Timbrado", project))

        ' SaveBitacora reads the status properties by late binding, writes one log row, and
        ' returns 1.
        Assert.Equal(1, dal.SaveBitacora(New SatelliteStatus With {.InstallationDate = New Date(2026, 1, 1), .Codigo = "Tablero", .Tabla = "ProductoSatelite", .RecordId = CStr(firstId), .Action = "UPDATE", .Observacion = "Version 3.1"}))
        ' Observacion ends up in the Comments column of the Bitacora row for the product's short
        ' name.
        Assert.Equal("Version 3.1", DataAccess.SqlHelper.ExecuteScalar("SELECT Comments FROM Bitacora WHERE LShortName = 'Tablero'", [GLOBAL].CONFIG_CORP.DbMinetraConnectionString))
        ' A plain Object lacks the properties, and the failure surfaces as exactly
        ' System.Exception.
        Assert.Throws(Of Exception)(Function() dal.SaveBitacora(New Object()))
    End Sub

    <Fact>
    Public Sub ScheduleAppointment_InsertsUpdatesAndListsAppointments()
        ' The agenda book id is resolved by the GetBookId database function, and the schedule
        ' below is bound to it.
        Dim agendaBook As Integer = CInt(SystemScalar("SELECT dbo.GetBookId('Agenda_Sistema')"))
        Dim schedule As New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "Agenda_Sistema", .IsPublic = False}
        ' Appointments are written and read in the context of the schedule assigned here.
        Dim appointments As New CLS_ScheduleAppointment With {.ScheduleConfigInfo = schedule}
        ' All-day visit at the start of the month, assigned to one user, with hour and minute kept
        ' as text.
        Dim visitId As Integer = appointments.InsertAppointment(New CLS_ScheduleAppointmentInfo With {.ActivityTypeName = "Visita", .AssignedUser = "JPR", .StartDate = New Date(2026, 12, 1), .StartHour = "09", .StartMinute = "30", .AllDay = True, .Location = "Oficina", .PercentComplete = 50, .Type = 1})
        ' A call later in the month, assigned to another user with the first user as supervisor,
        ' and with Notify set.
        Dim callId As Integer = appointments.InsertAppointment(New CLS_ScheduleAppointmentInfo With {.ActivityTypeName = "Llamada", .AssignedUser = "ANA", .Supervisor = "JPR", .StartDate = New Date(2026, 12, 20), .Notify = True})
        Dim visit As CLS_ScheduleAppointmentInfo = appointments.GetEntityObject(visitId)
        ' ScheduleConfigCode is filled from the bound schedule, not from the appointment.
        Assert.Equal({"Visita", "JPR", "Oficina", "Agenda_Sistema", "09", "30"}, {visit.ActivityTypeName, visit.AssignedUser, visit.Location, visit.ScheduleConfigCode, visit.StartHour, visit.StartMinute})
        Assert.Equal(New Date(2026, 12, 1), visit.StartDate)
        Assert.True(visit.AllDay)
        Assert.False(visit.Notify)
        Assert.True(appointments.GetEntityObject(callId).Notify)

        visit.Comment = "Llevar contrato"
        visit.StatusId = CLS_ScheduleAppointmentInfo.eStatus.EnProceso
        ' UpdateAppointment returns one affected row as a Long.
        Assert.Equal(1L, appointments.UpdateAppointment(visit))
        visit = appointments.GetEntityObject(visitId)
        Assert.Equal("Llevar contrato", visit.Comment)
        Assert.Equal(CLS_ScheduleAppointmentInfo.eStatus.EnProceso, visit.StatusId)
        Assert.Equal(callId, Assert.Single(appointments.FindBy(New CLS_ScheduleAppointmentInfo With {.AssignedUser = "ANA"})).Id)
        ' Insert and Update are also available alongside InsertAppointment and UpdateAppointment,
        ' and they round-trip Notify and Resultado.
        Dim taskId As Integer = appointments.Insert(New CLS_ScheduleAppointmentInfo With {.ActivityTypeName = "Tarea", .AssignedUser = "LUZ", .StartDate = New Date(2026, 12, 5), .Notify = True})
        Dim task As CLS_ScheduleAppointmentInfo = appointments.GetEntityObject(taskId)
        Assert.True(task.Notify)
        task.Resultado = "Hecho"
        Assert.Equal(1L, appointments.Update(task))
        Assert.Equal("Hecho", appointments.GetEntityObject(taskId).Resultado)

        ' Before the 10th only the visit is due and not yet acknowledged.
        Assert.Equal(1, appointments.GetExpiredActivitiesNumber(schedule, "JPR", New Date(2026, 12, 10)))
        ' The call is assigned to the other user but starts after the cut-off day, so that user
        ' has nothing expired.
        Assert.Equal(0, appointments.GetExpiredActivitiesNumber(schedule, "ANA", New Date(2026, 12, 10)))
        ' Referencia_ID is set to ID on every appointment row so that GetAppointments picks them
        ' up.
        SystemScalar("UPDATE " & Functions.GetHeaderTableName(CLS_ScheduleAppointment.BookName) & " SET Referencia_ID = ID")
        Dim mine As DataTable = appointments.GetAppointments("JPR", New List(Of CLS_ScheduleConfigInfo) From {schedule})
        ' Both the visit assigned to the user and the call that user supervises are returned. The
        ' task of a third user is not. Ids are sorted before comparing.
        Assert.Equal({visitId, callId}, mine.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("ID"))).OrderBy(Function(i) i).ToArray())
        ' An empty schedule list gives Nothing, not an empty table.
        Assert.Null(appointments.GetAppointments("JPR", New List(Of CLS_ScheduleConfigInfo)))

        ' DeleteAppointment returns one affected row as a Long.
        Assert.Equal(1L, appointments.DeleteAppointment(callId))
        Assert.Null(appointments.GetEntityObject(callId))
    End Sub

    <Fact>
    Public Sub ScheduleConfig_InsertsReadsUpdatesFinds_AndCreatesTheDetailView()
        Dim dal As New CLS_ScheduleConfigDAL()
        Dim agendaBook As Integer = CInt(SystemScalar("SELECT dbo.GetBookId('Agenda_Sistema')"))
        Dim salesId As Integer = dal.Insert(New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "VENTAS", .Name = "Agenda de ventas", .IsPublic = True, .Notificar = True, .ReportId1 = 5})
        Dim supportId As Integer = dal.Insert(New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "SOPORTE", .Name = "Agenda de soporte"})
        ' A second configuration with an existing code raises exactly System.Exception.
        Assert.Throws(Of Exception)(Function() dal.Insert(New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "VENTAS"}))
        Assert.Equal(salesId, dal.GetId("VENTAS"))
        Dim sales As CLS_ScheduleConfigInfo = dal.GetScheduleConfig(salesId)
        Assert.Equal({"VENTAS", "Agenda de ventas"}, {sales.Code, sales.Name})
        Assert.True(sales.IsPublic)
        Assert.True(sales.Notificar)
        Assert.Equal({agendaBook, 5}, {sales.BookId, sales.ReportId1})
        Assert.False(dal.GetScheduleConfig("SOPORTE").IsPublic)

        ' CreateView needs a column named after the schedule code in both the detail table and the
        ' appointment header table, so VENTAS is added to each first.
        SystemScalar("ALTER TABLE scheduledetailinst ADD VENTAS numeric(9) NULL")
        SystemScalar("ALTER TABLE " & Functions.GetHeaderTableName(CLS_ScheduleAppointment.BookName) & " ADD VENTAS numeric(9) NULL")
        ' CreateView builds a view named from the code and writes the name into ViewName on the
        ' passed object.
        dal.CreateView(sales)
        Assert.Equal("iView_scheduledetail_VENTAS", sales.ViewName)
        ' The new view can be queried and is empty, since no appointment carries the VENTAS column
        ' yet.
        Assert.Equal(0, CInt(SystemScalar("SELECT COUNT(*) FROM iView_scheduledetail_VENTAS")))
        ' ViewName is only stored once Update saves the object that CreateView changed.
        dal.Update(sales)
        Assert.Equal("iView_scheduledetail_VENTAS", dal.GetScheduleConfig("VENTAS").ViewName)
        Assert.Equal(supportId, Assert.Single(dal.FindBy(New CLS_ScheduleConfigInfo With {.Name = "Agenda de soporte"})).Id)
        ' A code with no matching columns makes CreateView throw exactly System.Exception.
        Assert.Throws(Of Exception)(Function() dal.CreateView(New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "NOEXISTE"}))
        dal.Delete(supportId)
        ' After deletion GetId gives 0.
        Assert.Equal(0, dal.GetId("SOPORTE"))
    End Sub

    <Fact>
    Public Sub TemplateFilters_AFilterWithTwoDetails_InsertLoadUpdateAndFind()
        ' The filter text references both variables. One default value contains an apostrophe to
        ' test quoting of detail values.
        Dim filter As New CLS_TemplateFilters With {.TemplateId = 144, .FilterSelection = "CLIENTE = @CLIENTE AND FECHA >= @DESDE", .FilterDescription = "Ventas por cliente", .ModifiedQuery = True,
            .FilterCollection = New List(Of CLS_TemplateFilters_Detail) From {
                New CLS_TemplateFilters_Detail With {.VariableName = "@CLIENTE", .FieldName = "CLIENTE", .FieldDescription = "Cliente", .FieldBookType = "STRING", .Operator = "=", .DefValue = "O'Brien", .Ask = True, .FieldHelpId = 7},
                New CLS_TemplateFilters_Detail With {.VariableName = "@DESDE", .Concatena = "AND", .FieldName = "FECHA", .FieldBookType = "DATE", .Operator = ">=", .Obligatorio = True, .EnvironmentVariable = 2}}}
        ' Insert is an instance method. It stores the filter and its details and returns the
        ' filter id.
        Dim filterId As Integer = filter.Insert()
        Dim other As Integer = New CLS_TemplateFilters With {.TemplateId = 145, .FilterDescription = "Otro filtro"}.Insert()
        ' Filters get consecutive ids, one apart.
        Assert.Equal(filterId + 1, other)

        Dim details As List(Of CLS_TemplateFilters_Detail) = CLS_TemplateFilters.GetFilterCollection(filterId)
        Assert.Equal({"@CLIENTE", "@DESDE"}, details.Select(Function(d) d.VariableName).ToArray())
        ' Each detail's Id is the id of its filter, not an id of its own.
        Assert.Equal({filterId, filterId}, details.Select(Function(d) d.Id).ToArray())
        Assert.Equal({"O'Brien", "STRING", "="}, {details(0).DefValue, details(0).FieldBookType, details(0).Operator})
        Assert.True(details(0).Ask)
        Assert.True(details(1).Obligatorio)
        Assert.Equal({7, 2}, {details(0).FieldHelpId, details(1).EnvironmentVariable})

        ' This constructor loads the stored filter and its details by id.
        Dim loaded As New CLS_TemplateFilters(filterId)
        Assert.Equal({"CLIENTE = @CLIENTE AND FECHA >= @DESDE", "Ventas por cliente"}, {loaded.FilterSelection, loaded.FilterDescription})
        Assert.Equal(144, loaded.TemplateId)
        Assert.True(loaded.ModifiedQuery)
        loaded.FilterSelection = "CLIENTE = @CLIENTE"
        ' Removing a detail from the collection and calling Update rewrites the stored details, so
        ' one remains.
        loaded.FilterCollection.RemoveAt(1)
        loaded.Update()
        Assert.Equal("CLIENTE = @CLIENTE", New CLS_TemplateFilters(filterId).FilterSelection)
        Assert.Single(CLS_TemplateFilters.GetFilterCollection(filterId))

        Assert.Equal(filterId, Assert.Single(CLS_TemplateFilters.FindBy(New CLS_TemplateFilters With {.TemplateId = 144})).FilterId)
        ' The description criterion matches as a fragment: filtro matches the second filter's
        ' description and not the first's.
        Assert.Equal(other, Assert.Single(CLS_TemplateFilters.FindBy(New CLS_TemplateFilters With {.FilterDescription = "filtro"})).FilterId)
        ' GetFilterId resolves a filter from its exact description.
        Assert.Equal(other, CLS_TemplateFilters.GetFilterId("Otro filtro"))
        ' A filter without details gives Nothing from GetFilterCollection.
        Assert.Null(CLS_TemplateFilters.GetFilterCollection(other))
        Assert.Null(CLS_TemplateFilters.FindBy(New CLS_TemplateFilters With {.TemplateId = 999}))
    End Sub

    <Fact>
    Public Sub TriggersSQL_DefinitionsAreKept_AndADeployedTriggerFiresOnAnInsert()
        ' The script marks the inserted rows of the trigger book as audited, so a later insert
        ' shows whether the deployed trigger fired.
        Dim audit As New CLS_TriggersSQL_Info With {.Name = "trAuditaTriggers", .Code = "AUD", .Description = "Sin auditar", .BookNameTrigger = CLS_TriggersSQL_DAL.BookName, .IsTriggerInserted = 1,
            .TriggerScript = "UPDATE tSQLTriggers SET Description = 'Auditado' WHERE CVE_ENC IN (SELECT CVE_ENC FROM inserted)"}
        Dim auditId As Integer = CLS_TriggersSQL_DAL.Insert(audit)
        ' The script starts with SET NOCOUNT ON. UpdateFieldTriggerScript changes that part below.
        Dim otherId As Integer = CLS_TriggersSQL_DAL.Insert(New CLS_TriggersSQL_Info With {.Name = "trOtro", .Code = "OTRO", .TriggerScript = "SET NOCOUNT ON ; PRINT 'x'", .IsTriggerUpdated = 1})
        Dim read As CLS_TriggersSQL_Info = CLS_TriggersSQL_DAL.GetEntityObjects(auditId)
        Assert.Equal({"trAuditaTriggers", "AUD", CLS_TriggersSQL_DAL.BookName}, {read.Name, read.Code, read.BookNameTrigger})
        Assert.Equal({1, 0, 0}, {read.IsTriggerInserted, read.IsTriggerUpdated, read.IsTriggerDeleted})
        Assert.Equal(otherId, CLS_TriggersSQL_DAL.GetEntityObjectsByCode("OTRO").Id)
        ' The call returns 0, yet the stored script of the second definition loses its leading SET
        ' NOCOUNT ON ; and keeps the rest, including the leading space.
        Assert.Equal(0, CLS_TriggersSQL_DAL.UpdateFieldTriggerScript())
        Assert.Equal(" PRINT 'x'", CLS_TriggersSQL_DAL.GetEntityObjects(otherId).TriggerScript)

        ' Deploys the stored definition as a real trigger on the book's table, for the inserts it
        ' is marked for.
        CLS_TriggersSQL_DAL.UpdateSQLBDD_Trigger(read)
        ' Deployed again, the trigger is dropped and created anew.
        CLS_TriggersSQL_DAL.UpdateSQLBDD_Trigger(read)
        ' Trigger names are compared in upper case, so the check does not depend on how the server
        ' reports their case.
        Assert.Contains("TRAUDITATRIGGERS", CLS_TriggersSQL_DAL.GetSimpleHelpTable_TriggersBDDSQL().Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("name")).ToUpperInvariant()))
        ' A script that fails to compile leaves the deployed trigger in place.
        Dim broken As CLS_TriggersSQL_Info = CLS_TriggersSQL_DAL.GetEntityObjects(auditId)
        broken.TriggerScript = "PRINT 'Sin cerrar"
        ' ThrowsAny accepts any exception type, because the failure comes from SQL Server and not
        ' from a plain Exception.
        Assert.ThrowsAny(Of Exception)(Function() CLS_TriggersSQL_DAL.UpdateSQLBDD_Trigger(broken))
        ' Inserting a new definition fires the deployed trigger. Its Description turns into
        ' Auditado, so the earlier deployment survived the failed one.
        Dim firedId As Integer = CLS_TriggersSQL_DAL.Insert(New CLS_TriggersSQL_Info With {.Name = "trNuevo", .Code = "NUEVO", .Description = "Sin auditar"})
        Assert.Equal("Auditado", CLS_TriggersSQL_DAL.GetEntityObjects(firedId).Description)
        ' The audit definition itself was inserted before the trigger existed, so it keeps its
        ' original Description.
        Assert.Equal("Sin auditar", CLS_TriggersSQL_DAL.GetEntityObjects(auditId).Description)

        read.Description = "Audita las altas"
        ' The Update result is not checked. The lookup by code proves the new description.
        CLS_TriggersSQL_DAL.Update(read)
        Assert.Equal("Audita las altas", CLS_TriggersSQL_DAL.GetEntityObjectsByCode("AUD").Description)
        CLS_TriggersSQL_DAL.Delete(otherId)
        Assert.Null(CLS_TriggersSQL_DAL.GetEntityObjects(otherId))
        ' Id 0 matches no definition and yields Nothing.
        Assert.Null(CLS_TriggersSQL_DAL.GetEntityObjects(0))
        ' The deployed trigger is dropped so later inserts into the same book in the shared
        ' database are not audited.
        SystemScalar("DROP TRIGGER TRAUDITATRIGGERS")
    End Sub

End Class
