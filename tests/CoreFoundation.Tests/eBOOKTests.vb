Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports CLS_FieldValues = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>eBOOK/DataLayer: the book catalogue (CLS_Conf_Bloq), the book tables (CLS_MAESTRA) and the book engine (Functions).</summary>
<Collection("StandIn")>
Public Class eBOOKTests

    ''' <summary>
    ''' Holds the shared fixture that xUnit passes to every class in this collection. No test here
    ''' reads it, but taking it in the constructor ties the class to the fixture's lifetime.
    ''' </summary>
    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    Private ReadOnly Property SystemDb As String
        Get
            ' Read on every access rather than cached, so a change to the configured System
            ' connection between tests is picked up by the next call.
            Return [GLOBAL].CONFIG.SystemConnectionString
        End Get
    End Property

    ''' <summary>Registers a book in p_Bloques, as a configured system has it.</summary>
    Private Sub Register(ByVal bookId As Integer, ByVal bookName As String, ByVal headerTable As String, ByVal detailTable As String)
        ' Values bind in order to @p0..@p3. The header and detail table names are only text in the
        ' registry; they need not exist yet. detailTable may be Nothing, as in the logical-delete
        ' test.
        Exec("INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET) VALUES (@p0, @p1, @p2, @p3)", bookId, bookName, headerTable, detailTable)
    End Sub

    <Fact>
    Public Sub ConfBloq_RegistersReadsUpdatesAndSearchesABook()
        Dim confBloq As New CLS_Conf_Bloq()
        ' The apostrophes in the name and description check that Insert quotes or binds its
        ' values. The id Insert returns is the key for every lookup that follows.
        Dim id As Integer = confBloq.Insert(New CLS_BookInfo With {.Name = "eO'Higgins", .Description = "Libro de O'Higgins", .TemplateId = 7, .HeaderTableName = "TC_PA_BLOQ_OH"})

        Dim byId As CLS_BookInfo = confBloq.GetBook(id)
        Assert.Equal("eO'Higgins", byId.Name)
        Assert.Equal("Libro de O'Higgins", byId.Description)
        Assert.Equal(7, byId.TemplateId)
        ' Status was not set on the inserted info, so Enabled is the default the catalogue stores
        ' for a new book.
        Assert.Equal(CLS_BookInfo.eStatus.Enabled, byId.Status)
        Assert.Equal("TC_PA_BLOQ_OH", byId.HeaderTableName)
        ' Only checks that the create stamp is within a day of the test machine's clock. That
        ' tolerates any offset between the client clock and the server clock that stamps the row.
        Assert.True(Math.Abs((Now - byId.CreateDate).TotalHours) < 24)
        ' Looking up "EO'HIGGINS" must find the book stored as "eO'Higgins", so lookup by name
        ' ignores case.
        Assert.Equal(id, confBloq.GetBook("EO'HIGGINS").Id)
        Assert.Equal(id, confBloq.GetBookId("eO'Higgins"))
        ' Expects the next free id to be one past the book just inserted. That holds only while no
        ' higher id exists in the catalogue when the test runs.
        Assert.Equal(id + 1, confBloq.GetNextAvailableBookId())

        byId.Description = "Cambiado"
        byId.Position = 3
        ' Update writes both the changed description and the new Position. The search that follows
        ' depends on Position 3 having been stored.
        confBloq.Update(byId)
        Assert.Equal("Cambiado", confBloq.GetBook(id).Description)

        ' Both Name and Position are set on the example, so FindBy must combine them.
        ' Assert.Single fails if the search also returns other books that share either value
        ' alone.
        Dim found As List(Of CLS_BookInfo) = confBloq.FindBy(New CLS_BookInfo With {.Name = "eO'Higgins", .Position = 3})
        Assert.Equal(id, Assert.Single(found).Id)
    End Sub

    <Fact>
    Public Sub ConfBloq_DeleteLogic_UnlinksTheBookFromItsAccountsConceptsLayoutsEventsAndHeaderRows()
        Dim confBloq As New CLS_Conf_Bloq()
        Dim id As Integer = confBloq.Insert(New CLS_BookInfo With {.Name = "eDeleteLogic", .HeaderTableName = "TC_PA_BLOQ_DL"})
        ' The header table gets only the two columns the logical delete touches: ID_BLOQ is
        ' cleared on its rows, and ID_DOC just gives the row content.
        Exec("CREATE TABLE TC_PA_BLOQ_DL (ID_DOC INT, ID_BLOQ INT)")
        ' Registers the same id and header table in p_Bloques, so the book is described both in
        ' the catalogue and in the registry that other lookups read.
        Register(id, "eDeleteLogic", "TC_PA_BLOQ_DL", Nothing)
        Exec("INSERT INTO TC_PA_BLOQ_DL (ID_DOC, ID_BLOQ) VALUES (1, @p0)", id)
        ' ORDEN 4 and the marker 'DL' let the assertion below find this account again and confirm
        ' that its order was reset, not just its book link.
        Exec("INSERT INTO CONF_CUENTAS (ID_BLOQ, ORDEN, humano) VALUES (@p0, 4, 'DL')", id)
        Exec("INSERT INTO CONF_BLOQ_CONCEPTOS (BOOKID) VALUES (@p0)", id)
        Exec("INSERT INTO LAYOUT_BLOQ (ID_BLOQ) VALUES (@p0)", id)
        Exec("INSERT INTO SYSTEM_EVENTS (ACTIVE, ENTITY_REFERENCE) VALUES (1, @p0)", id)

        ' A single call is expected to unlink every dependent table seeded above while keeping the
        ' catalogue row itself.
        confBloq.DeleteLogic(id)

        ' Header rows are kept but lose their book link: no row of the book's table may still
        ' carry an ID_BLOQ.
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM TC_PA_BLOQ_DL WHERE ID_BLOQ IS NOT NULL")))
        ' The account row survives with ID_BLOQ set to NULL and ORDEN reset from 4 to 0, so it no
        ' longer sorts under the book.
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM CONF_CUENTAS WHERE humano = 'DL' AND ID_BLOQ IS NULL AND ORDEN = 0")))
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM CONF_BLOQ_CONCEPTOS WHERE BOOKID = @p0", id)))
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM LAYOUT_BLOQ WHERE ID_BLOQ = @p0", id)))
        ' Only active events are counted, so deactivating the event row satisfies this check as
        ' well as deleting it.
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM SYSTEM_EVENTS WHERE ENTITY_REFERENCE = @p0 AND ACTIVE = 1", id)))
        ' The catalogue row is still readable by id, which is what makes this delete logical
        ' rather than physical.
        Assert.NotNull(confBloq.GetBook(id))
    End Sub

    <Fact>
    Public Sub ConfBloq_SimpleHelpFindBy_FiltersByTheBooksOwnIdAndName()
        Dim confBloq As New CLS_Conf_Bloq()
        Dim id As Integer = confBloq.Insert(New CLS_BookInfo With {.Name = "eSimpleHelp", .TemplateId = 2})
        ' An account row that points at the book is present during the search. Assert.Single below
        ' then requires the book once, with its own id and template.
        Exec("INSERT INTO CONF_CUENTAS (ID_BLOQ, ORDEN) VALUES (@p0, 1)", id)

        Dim found As List(Of CLS_BookInfo) = confBloq.SimpleHelp_FindBy(New CLS_BookInfo With {.Id = id, .Name = "eSimpleHelp"})

        Dim book As CLS_BookInfo = Assert.Single(found)
        Assert.Equal(id, book.Id)
        Assert.Equal(2, book.TemplateId)
    End Sub

    <Fact>
    Public Sub ConfBloq_GetBookByName_SkipsADisabledBook_AndGetBookIdOfAnUnknownNameIsZero()
        Dim confBloq As New CLS_Conf_Bloq()
        ' Inserted directly as Disabled, so the name lookup below has a disabled book to skip.
        Dim id As Integer = confBloq.Insert(New CLS_BookInfo With {.Name = "eDisabled", .Status = CLS_BookInfo.eStatus.Disabled})

        Assert.Equal(CLS_BookInfo.eStatus.Disabled, confBloq.GetBook(id).Status)
        ' The lookup by id still returns the disabled book, but the lookup by name returns Nothing
        ' for it. Only name lookups filter on status.
        Assert.Null(confBloq.GetBook("eDisabled"))
        ' An unknown name yields 0 rather than an exception, so callers must treat 0 as "no such
        ' book".
        Assert.Equal(0, confBloq.GetBookId("eNoSuchBook"))
    End Sub

    <Fact>
    Public Sub Maestra_LooksUpABooksTablesByNameAndById()
        ' The two tables are never created: these lookups only need the registry row that maps the
        ' name and the id to table names.
        Register(7401, "eLookup", "eLookup_Enc", "eLookup_Det")
        Dim maestra As New CLS_MAESTRA()

        Assert.Equal("eLookup_Enc", maestra.GetHeaderTableName("eLookup"))
        Assert.Equal("eLookup_Enc", maestra.GetHeaderTableName(7401))
        Assert.Equal("eLookup_Det", maestra.GetDetailTableName("eLookup"))
        Assert.Equal("eLookup_Det", maestra.GetDetailTableName(7401))
        ' The transaction overload must read the same registry row over the transaction's own
        ' connection.
        Dim transaction As New DataAccess.CLS_SqlCommandWithTransaction(SystemDb)
        Assert.Equal("eLookup_Enc", maestra.GetHeaderTableName("eLookup", transaction))
        ' Nothing was written inside the transaction. The rollback releases its connection before
        ' the next lookup runs without one.
        transaction.RollBackTransaction()
        ' An unregistered name gives Nothing rather than throwing.
        Assert.Null(maestra.GetHeaderTableName("eNoSuchBook"))
    End Sub

    <Fact>
    Public Sub Maestra_CreatesABooksTablesAndRenamesItsHeaderTable()
        Dim maestra As New CLS_MAESTRA()
        ' The tables are created before the book is registered, so CreateTabEnc and CreateTabDet
        ' take the book id as a parameter instead of looking it up.
        maestra.CreateTabEnc("eCreate_Enc", 7501)
        maestra.CreateTabDet("eCreate_Det", 7501)
        Register(7501, "eCreate", "eCreate_Enc", "eCreate_Det")

        ' WHERE 1 = 0 returns no rows but still fills the DataTable's columns, which is all the
        ' schema check needs.
        Dim header As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM eCreate_Enc WHERE 1 = 0", SystemDb)
        Dim detail As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM eCreate_Det WHERE 1 = 0", SystemDb)
        ' Compares names and order exactly. Adding, removing or reordering a fixed column in
        ' CreateTabEnc makes this fail, and the same holds for CreateTabDet below.
        Assert.Equal({"CVE_ENC", "CVE_BLOQ", "NUM_DOC", "FHA_ALTA", "FHA_CAMBIO", "USUARIO", "ULTIMOUSR", "ACTUALIZADO", "NUMDOCPADRE", "BLQPADRE", "CONT_ENC", "Concatenado"},
                     header.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({"idDet", "CVE_BLOQ", "CVE_ENC", "NUM_DOC", "FHA_ALTA", "FHA_CAMBIO", "ACTUALIZADO", "USUARIO", "CONT_DET", "Concatenado"},
                     detail.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())

        ' Returns True when both the physical table and the registry entry were renamed.
        Assert.True(maestra.ChangeBookHeaderTableName("eCreate", "eCreate_Hdr"))

        Assert.Equal("eCreate_Hdr", maestra.GetHeaderTableName(7501))
        ' Counting rows under the new name proves the table itself was renamed, not just the
        ' registry text.
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM eCreate_Hdr")))
        ' OBJECT_ID of the old name comes back NULL, so no table is left under it.
        Assert.True(IsDBNull(Exec("SELECT OBJECT_ID('eCreate_Enc')")))
    End Sub

    <Fact>
    Public Sub Maestra_ChangeBookId_RekeysTheRegistryAndTheBooksRows()
        Dim maestra As New CLS_MAESTRA()
        maestra.CreateTabEnc("eRekey_Enc", 7502)
        maestra.CreateTabDet("eRekey_Det", 7502)
        Register(7502, "eRekey", "eRekey_Enc", "eRekey_Det")
        ' A header row keyed to the old book id, so the change of id can be checked on data as
        ' well as on the registry.
        Exec("INSERT INTO eRekey_Enc (CVE_BLOQ, NUM_DOC) VALUES (7502, 1)")

        ' Given the book's name and the new id, returns True once the registry and the book's rows
        ' carry the new id.
        Assert.True(maestra.ChangeBookId("eRekey", 7503))

        Assert.Equal("eRekey_Enc", maestra.GetHeaderTableName(7503))
        ' The row inserted under the old id now carries the new one in CVE_BLOQ.
        Assert.Equal(7503, CInt(Exec("SELECT CVE_BLOQ FROM eRekey_Enc WHERE NUM_DOC = 1")))
        ' No registry row for the name is left under any other id, so the old entry was rekeyed,
        ' not copied.
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM p_Bloques WHERE Nombre_bloq = 'eRekey' AND Cve_bloq <> 7503")))
    End Sub

    ' The book engine (eBOOK.DataLayer.Functions)
    <Fact>
    Public Sub Functions_InsertinBook_FilesDetailRowsUnderTheDocument_AndUpdateinBookReplacesThem()
        ' Header values are name, value and field type. Numero tells the engine to write the value
        ' as a number.
        Dim header As New List(Of CLS_FieldValues) From {New CLS_FieldValues("BookId", 9001, ModEnums.FieldType.Numero)}
        ' Each inner list is one detail row. Two rows are given so the count below can tell "all
        ' filed" from "only one filed".
        Dim details As New List(Of List(Of CLS_FieldValues)) From {
            New List(Of CLS_FieldValues) From {New CLS_FieldValues("Concatenado", "uno")},
            New List(Of CLS_FieldValues) From {New CLS_FieldValues("Concatenado", "dos")}}

        ' Given the book name, the engine writes iSpecialEvent_Sist_Enc and iSpecialEvent_Sist_Det
        ' and returns the document number it assigned.
        Dim numDoc As Integer = Functions.InsertinBook("iSpecialEvent_Sist", header, details)

        ' The header's own key is read back, because detail rows must point to it as well as to
        ' the document number.
        Dim cveEnc As Object = Exec("SELECT CVE_ENC FROM iSpecialEvent_Sist_Enc WHERE NUM_DOC = @p0 AND BookId = 9001", numDoc)
        ' Both detail rows are filed under the document number and under the header key just read.
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM iSpecialEvent_Sist_Det WHERE NUM_DOC = @p0 AND CVE_ENC = @p1", numDoc, cveEnc)))

        Dim replaced As New List(Of List(Of CLS_FieldValues)) From {New List(Of CLS_FieldValues) From {New CLS_FieldValues("Concatenado", "tres")}}
        ' Returns 1 for the updated document. It also changes BookId from 9001 to 9002 and passes
        ' a single replacement detail row.
        Assert.Equal(1, Functions.UpdateinBook("iSpecialEvent_Sist", New List(Of CLS_FieldValues) From {New CLS_FieldValues("BookId", 9002, ModEnums.FieldType.Numero)}, replaced, numDoc))
        Assert.Equal("tres", Exec("SELECT Concatenado FROM iSpecialEvent_Sist_Det WHERE NUM_DOC = @p0", numDoc))
        ' The two original detail rows were removed, not kept beside the new one: 2 before, 1
        ' after.
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM iSpecialEvent_Sist_Det WHERE NUM_DOC = @p0", numDoc)))
    End Sub

    <Fact>
    Public Sub Functions_WritesBlankNumbersAndEmptyDatesAsNull_AndRefusesAnUnregisteredBook()
        ' A blank Numero, a Date.MinValue Fecha and a text "True" SiNo probe how empty and text
        ' values are converted before writing.
        Dim numDoc As Integer = Functions.InsertinBook("iSpecialEvent_Sist", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("BookId", "", ModEnums.FieldType.Numero),
            New CLS_FieldValues("FHA_CAMBIO", Date.MinValue, ModEnums.FieldType.Fecha),
            New CLS_FieldValues("ACTUALIZADO", "True", ModEnums.FieldType.SiNo)})

        ' The blank number and the minimum date are both written as NULL, while "True" is written
        ' as 1.
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM iSpecialEvent_Sist_Enc WHERE NUM_DOC = @p0 AND BookId IS NULL AND FHA_CAMBIO IS NULL AND ACTUALIZADO = 1", numDoc)))
        ' xUnit's Assert.Throws matches the exact type, so an unregistered book must raise
        ' System.Exception itself, not a subclass.
        Assert.Throws(Of Exception)(Sub() Functions.InsertinBook("eNoSuchBook", New List(Of CLS_FieldValues)))
    End Sub

End Class

''' <summary>
''' eBOOK/DataLayer: a book's rows edited directly (Datasets/CLS_BookDataset and CLS_BookDataAdapter,
''' CLS_Book_Document), attachments, session variables, subsets and the book helpers.
''' </summary>
<Collection("StandIn")>
Public Class BookDataTests

    ''' <summary>First value of the SQL run on the System database (Nothing for none or NULL).</summary>
    Private Shared Function Exec(ByVal sql As String) As Object
        ' Takes no parameters, so any value in the SQL is concatenated in. The tests pass only
        ' integers or fixed literals that way.
        Return DataAccess.SqlHelper.ExecuteScalar(sql, [GLOBAL].CONFIG.SystemConnectionString)
    End Function

    ''' <summary>Runs the work with user (or no user) signed in, then restores the previous one.</summary>
    Private Sub SignedIn(ByVal user As Classes.CLS_USUARIO, ByVal work As Action)
        ' The previous user is captured before the swap so that it can be put back.
        Dim previous As Classes.CLS_USUARIO = [GLOBAL].gUsuario
        [GLOBAL].gUsuario = user
        Try
            work()
        Finally
            ' Runs even when the work throws, so a failed test does not leave its user signed in
            ' for the next one.
            [GLOBAL].gUsuario = previous
        End Try
    End Sub

    ''' <summary>
    ''' Only DESCRIPCION is set here. Ids, stamps and the GUID are left for the dataset and the
    ''' update to fill in.
    ''' </summary>
    Private Shared Function AddRow(ByVal table As DataTable, ByVal description As String) As DataRow
        Dim row As DataRow = table.NewRow()
        row("DESCRIPCION") = description
        table.Rows.Add(row)
        Return row
    End Function

    <Fact>
    Public Sub BookDataset_AddsAndChangesRowsAsTheSignedInUser_AndFillsByFilter()
        SignedIn(New Classes.CLS_USUARIO With {.Login = "editor"},
            Sub()
                ' The book id is looked up because the rows must later carry it in ID_BIBLIOTECA.
                Dim bookId As Integer = New CLS_Conf_Bloq().GetBookId("Documentos")
                Dim byName As New Datasets.CLS_BookDataset("Documentos")
                Dim first As DataRow = AddRow(byName.HeaderTable, "ds-uno")
                ' Each added row already has its own ID_GUID before any Update, so the dataset
                ' fills it when a row is added.
                Assert.NotEqual(first("ID_GUID"), AddRow(byName.HeaderTable, "ds-dos")("ID_GUID"))
                ' Update needs a signed-in user. Inside SignedIn, the login 'editor' is the one
                ' the stamps below expect.
                byName.Update()

                ' After Update the row's ID holds the new CVE_ENC, and the stored row has ID equal
                ' to CVE_ENC. The id is written back both to the client and to the table.
                Assert.Equal(CLng(Exec("SELECT CVE_ENC FROM Documentos_Enc WHERE DESCRIPCION = 'ds-uno' AND ID = CVE_ENC")), CLng(first("ID")))
                ' Both rows are stamped on insert with the signed-in login, the creation date,
                ' ACTIVO = 1, a GUID and the book id. The book id is an Integer, so concatenating
                ' it into the SQL is plain.
                Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM Documentos_Enc WHERE DESCRIPCION LIKE 'ds-%' AND USUARIO = 'editor' AND FHA_ALTA IS NOT NULL AND ACTIVO = 1 AND ID_GUID IS NOT NULL AND ID_BIBLIOTECA = " & bookId)))

                ' The second constructor takes the book id and a filter, so only the 'ds-dos' row
                ' is loaded.
                Dim byId As New Datasets.CLS_BookDataset(bookId, "DESCRIPCION = 'ds-dos'")
                ' Assert.Single returns the only loaded row, and the assignment changes its
                ' DESCRIPCION in place.
                Assert.Single(byId.HeaderTable.Rows)("DESCRIPCION") = "ds-dos cambiado"
                byId.Update()
                ' An update of an existing row stamps ULTIMOUSR with the login and sets
                ' FHA_CAMBIO.
                Assert.Equal("editor", Exec("SELECT ULTIMOUSR FROM Documentos_Enc WHERE DESCRIPCION = 'ds-dos cambiado' AND FHA_CAMBIO IS NOT NULL"))

                ' FillTable reloads with the new filter. Assert.Single then proves the earlier
                ' 'ds-dos' row was dropped from the table, not kept beside the new one.
                byId.FillTable("DESCRIPCION LIKE 'ds-uno%'")
                Assert.Equal("ds-uno", Assert.Single(byId.HeaderTable.Rows)("DESCRIPCION"))
            End Sub)
    End Sub

    <Fact>
    Public Sub BookDataset_Update_RefusesWithoutASignedInUser()
        SignedIn(Nothing,
            Sub()
                Dim dataset As New Datasets.CLS_BookDataset("Documentos")
                AddRow(dataset.HeaderTable, "ds-sin usuario")
                ' With no signed-in user, Update throws an Exception whose message names the user.
                Dim refused As Exception = Assert.Throws(Of Exception)(Sub() dataset.Update())
                Assert.Contains("usuario", refused.Message)
                ' The refused Update wrote nothing, so the check for a user comes before any
                ' insert.
                Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM Documentos_Enc WHERE DESCRIPCION = 'ds-sin usuario'")))
            End Sub)
    End Sub

    <Fact>
    Public Sub BookDataset_UpdateInsideATransaction_IsUndoneByItsRollback()
        SignedIn(New Classes.CLS_USUARIO With {.Login = "editor"},
            Sub()
                Dim transaction As New DataAccess.CLS_SqlCommandWithTransaction([GLOBAL].CONFIG.SystemConnectionString)
                ' Built with the transaction, so the dataset's load and its Update share the same
                ' uncommitted work.
                Dim dataset As New Datasets.CLS_BookDataset("Documentos", "DESCRIPCION LIKE 'ds-tx%'", transaction)
                AddRow(dataset.HeaderTable, "ds-tx")
                dataset.Update(transaction)
                ' The row is visible through the transaction's own connection, stamped with the
                ' login, before anything is committed.
                Assert.Equal(1, CInt(transaction.ExecuteScalar("SELECT COUNT(*) FROM Documentos_Enc WHERE DESCRIPCION = 'ds-tx' AND USUARIO = 'editor'")))
                transaction.RollBackTransaction()
                ' After the rollback the row is gone, so the dataset's Update wrote only through
                ' the given transaction.
                Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM Documentos_Enc WHERE DESCRIPCION = 'ds-tx'")))
            End Sub)
    End Sub

    <Fact>
    Public Sub BookDataAdapter_TransactionCommands_InsertReturnsTheNewId_UpdateAndDeleteByTheRowsId()
        Dim added As New List(Of DataRow)
        ' Two passes, each in its own transaction. The second pass reloads rows the first one
        ' committed, then deletes one, changes one and adds one.
        Dim changes As Action(Of DataTable)() = {
            Sub(table) added.AddRange({AddRow(table, "ad-borrar"), AddRow(table, "ad-cambiar")}),
            Sub(table)
                ' Both rows came from the first pass, so their IDs were already returned into the
                ' client rows and are what the update and delete match on.
                table.Select("DESCRIPCION = 'ad-borrar'")(0).Delete()
                table.Select("DESCRIPCION = 'ad-cambiar'")(0)("DESCRIPCION") = "ad-cambiado"
                added.Add(AddRow(table, "ad-nuevo"))
            End Sub}
        For Each change In changes
            ' A fresh transaction per pass, so the first pass's inserts are committed before the
            ' second pass loads them.
            Dim transaction As New DataAccess.CLS_SqlCommandWithTransaction([GLOBAL].CONFIG.SystemConnectionString)
            Try
                ' The select command is bound to the transaction. The builder's generated commands
                ' start from its connection and transaction.
                Dim adapter As New SqlDataAdapter(New SqlCommand("SELECT * FROM Documentos_Enc WHERE DESCRIPCION LIKE 'ad-%'", transaction.Connection, transaction.Transaction))
                ' GetInsertCommand(True) and the others name parameters after columns. The book
                ' adapter's helpers then wrap these base commands for the transaction.
                Using builder As New SqlCommandBuilder(adapter)
                    adapter.InsertCommand = Datasets.CLS_BookDataAdapter.GetBookInsertCommand(builder.GetInsertCommand(True), transaction)
                    adapter.UpdateCommand = Datasets.CLS_BookDataAdapter.GetBookUpdateCommand(builder.GetUpdateCommand(True), transaction)
                    ' The delete helper is also given the table name, which the insert and update
                    ' helpers are not.
                    adapter.DeleteCommand = Datasets.CLS_BookDataAdapter.GetBookDeleteCommand("Documentos_Enc", builder.GetDeleteCommand(True), transaction)
                End Using
                Dim table As New DataTable()
                adapter.Fill(table)
                change(table)
                ' Sends the pass's inserts, updates and deletes through the wrapped commands. The
                ' insert command is expected to return each new row's ID into it.
                adapter.Update(table)
                transaction.Transaction.Commit()
            Finally
                ' Runs after the commit as well. The assertions below rely on it not undoing a
                ' transaction that was already committed.
                transaction.RollBackTransaction()
            End Try
        Next

        ' added(2) is the 'ad-nuevo' row from the second pass. Its ID must equal the stored
        ' CVE_ENC.
        Assert.Equal(CLng(Exec("SELECT CVE_ENC FROM Documentos_Enc WHERE DESCRIPCION = 'ad-nuevo'")), CLng(added(2)("ID")))
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM Documentos_Enc WHERE DESCRIPCION = 'ad-borrar'")))
        ' added(1) is the 'ad-cambiar' row from the first pass. Its ID, returned then, finds the
        ' row that the second pass renamed.
        Assert.Equal("ad-cambiado", Exec("SELECT DESCRIPCION FROM Documentos_Enc WHERE ID = " & CLng(added(1)("ID"))))
    End Sub

    <Fact>
    Public Sub BookDataset_DeletesARowByItsId()
        SignedIn(New Classes.CLS_USUARIO With {.Login = "editor"},
            Sub()
                Dim adding As New Datasets.CLS_BookDataset("Documentos")
                ' The row is added and saved first, so the delete below goes against a stored row
                ' with a real ID.
                AddRow(adding.HeaderTable, "ds-borrar")
                adding.Update()
                Dim dataset As New Datasets.CLS_BookDataset("Documentos", "DESCRIPCION = 'ds-borrar'")
                ' Marks the only loaded row deleted. The following Update must remove it by its
                ' ID.
                Assert.Single(dataset.HeaderTable.Rows).Delete()
                dataset.Update()
            End Sub)
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM Documentos_Enc WHERE DESCRIPCION = 'ds-borrar'")))
    End Sub

    <Fact>
    Public Sub BookDocument_LoadsADocumentsRows_AndUpdateReturnsTheNewRowsIdIntoIt()
        ' Set before the document is built. The test expects new rows to get their object id in
        ' ID_GUID, which is the column this setting names.
        [GLOBAL].CONFIG.ID_DATABASEOBJECT = "ID_GUID"
        ' Two rows for document 5501 and one for 5502, so loading 5501 must filter by document
        ' number.
        Exec("INSERT INTO Documentos_Det (ir_doc_num_Doc, DESCRIPCION) VALUES (5501, 'doc-a')")
        Exec("INSERT INTO Documentos_Det (ir_doc_num_Doc, DESCRIPCION) VALUES (5501, 'doc-b')")
        Exec("INSERT INTO Documentos_Det (ir_doc_num_Doc, DESCRIPCION) VALUES (5502, 'doc-c')")
        Dim document As New CLS_Book_Document("Documentos_Det")
        ' Setting Num_Doc loads the document's rows into dtDocument. The order is not asserted,
        ' hence the sort below.
        document.Num_Doc = 5501
        Assert.Equal({"doc-a", "doc-b"}, document.dtDocument.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DESCRIPCION"))).OrderBy(Function(d) d).ToArray())

        Dim row As DataRow = document.dtDocument.NewRow()
        row("ir_doc_num_Doc") = 5501
        row("DESCRIPCION") = "doc-nuevo"
        document.dtDocument.Rows.Add(row)
        Dim other As DataRow = document.dtDocument.NewRow()
        other("ir_doc_num_Doc") = 5501
        ' The second new row sets only the document number. It still gets its own ID_GUID,
        ' different from the first row's.
        document.dtDocument.Rows.Add(other)
        Assert.NotEqual(row("ID_GUID"), other("ID_GUID"))
        ' After Update(True), the new row's code column holds the idDet the table assigned, so ids
        ' flow back into the document's rows.
        document.Update(True)

        Assert.Equal(CInt(Exec("SELECT idDet FROM Documentos_Det WHERE DESCRIPCION = 'doc-nuevo' AND ir_doc_num_Doc = 5501 AND ID_GUID IS NOT NULL")), CInt(row("CODIGO_LORVAVEX")))
        ' A table that does not exist makes the constructor throw a plain Exception.
        Assert.Throws(Of Exception)(Function() New CLS_Book_Document("Documentos_NoExiste"))
    End Sub

    <Fact>
    Public Sub FileAttach_AttachesReadsUpdatesFindsAndDeletesFilesOfARecord()
        Dim files As New CLS_FileAttach()
        ' Files are keyed by ProgramSec and IdSec. Both files here belong to the same record,
        ' "FA69" with IdSec 1.
        Dim first As Integer = files.Insert(New CLS_FileAttachInfo With {.FileName = "uno.pdf", .ContentType = "application/pdf", .ProgramSec = "FA69", .IdSec = 1, .FileData = {1, 2, 3}})
        Dim second As Integer = files.Insert(New CLS_FileAttachInfo With {.FileName = "d'os.txt", .ContentType = "text/plain", .ProgramSec = "FA69", .IdSec = 1, .FileData = {4, 5}})

        Assert.Equal(New Byte() {1, 2, 3}, files.GetFileData(first))
        Dim read As CLS_FileAttachInfo = files.GetFileAttach(second, True)
        Assert.Equal("d'os.txt", read.FileName)
        ' FileSize is not set on insert, yet reads as 2, the length of the two stored bytes.
        Assert.Equal(2, read.FileSize)
        Assert.Equal(New Byte() {4, 5}, read.FileData)

        read.FileData = {9, 9, 9, 9}
        Assert.Equal(1, files.Update(read))
        ' After the data is replaced with four bytes, FileSize reads 4 even when the data itself
        ' is not loaded (False).
        Assert.Equal(4, files.GetFileAttach(second, False).FileSize)
        ' ContentType "text" finds "text/plain", so FindBy matches part of the value. ProgramSec
        ' then narrows the result to the one file.
        Assert.Equal(second, Assert.Single(files.FindBy(New CLS_FileAttachInfo With {.ProgramSec = "FA69", .ContentType = "text"}, False)).Id)

        files.Delete(first)
        Assert.Null(files.GetFileAttach(first, True))
        ' With the first file deleted, the lookup by record returns the remaining file's updated
        ' bytes.
        Assert.Equal(New Byte() {9, 9, 9, 9}, files.GetFileData("FA69", 1))
        ' A Nothing example throws instead of returning every file.
        Assert.Throws(Of Exception)(Function() files.FindBy(Nothing, False))
    End Sub

    <Fact>
    Public Sub FileFieldAttachment_AttachesAFileToAFieldOfARow_ReadsUpdatesAndDeletesIt()
        Dim dao As New CLS_FileFieldAttachmentDAO()
        Dim photo As New CLS_FileFieldAttachInfo With {.FileName = "foto.png", .FileSize = 3, .FileData = {7, 8, 9}, .ContentType = "image/png", .BookId = 70, .SectionType = "E", .RowId = 1, .FieldName = "FOTO", .UserInitials = "ABC"}
        Dim first As Integer = dao.Insert(photo)
        Dim second As Integer = dao.Insert(New CLS_FileFieldAttachInfo With {.FileName = "firma.png", .FileSize = 1, .FileData = {1}, .BookId = 70, .SectionType = "E", .RowId = 2, .FieldName = "FOTO"})
        ' The second insert gets the next id, one past the first.
        Assert.Equal(first + 1, second)

        ' A file is found by book, section, row and field name. The id is not needed.
        Assert.Equal("foto.png", dao.GetFileName(70, "E", 1, "FOTO"))
        Assert.Equal(New Byte() {7, 8, 9}, dao.GetFileData(70, "E", 1, "FOTO"))
        photo.FileName = "foto2.png"
        photo.FileData = {6}
        ' Updating the same object changes the stored name and data and reports one row affected.
        Assert.Equal(1, dao.Update(photo))
        Assert.Equal("foto2.png", dao.GetFileName(70, "E", 1, "FOTO"))

        Assert.Equal(1, dao.Delete(70, "E", 1, "FOTO"))
        ' Once the file is deleted, the name lookup returns String.Empty, while the data lookup
        ' below returns Nothing.
        Assert.Equal(String.Empty, dao.GetFileName(70, "E", 1, "FOTO"))
        Assert.Equal(1, dao.Delete(second))
        Assert.Null(dao.GetFileData(70, "E", 2, "FOTO"))
        ' Insert(Nothing) throws an Exception whose message contains "not valid".
        Assert.Contains("not valid", Assert.Throws(Of Exception)(Function() dao.Insert(Nothing)).Message)
    End Sub

    <Fact>
    Public Sub SessionVariables_SavedReadUpdatedAndCleared()
        SignedIn(New Classes.CLS_USUARIO With {.Login = "sesion", .Iniciales = "SV"},
            Sub()
                ' Status 86 marks this test's session so findBy can single it out. Create_User is
                ' not set here.
                Call New CLS_SESSVARS_HDR With {.Session_Status = 86}.Insert()
                Dim session As CLS_SESSVARS_HDR = Assert.Single(CLS_SESSVARS_HDR.findBy(New CLS_SESSVARS_HDR With {.Session_Status = 86}))
                ' Create_User is filled from the signed-in user's initials ("SV"), not from the
                ' login.
                Assert.Equal("SV", session.Create_User)
                For Each name As String In {"A", "B", "C"}
                    ' The apostrophe in each value checks quoting. Three variables are stored so
                    ' the counts below can tell one from all.
                    Call New CLS_SESSVARS_DET With {.Session_Id = session.Session_Id, .Var_Name = name, .Var_Value = "v'" & name}.Insert()
                Next

                ' Loads one variable by its session id and name.
                Dim b As New CLS_SESSVARS_DET(session.Session_Id, "B")
                Assert.Equal("v'B", b.Var_Value)
                b.Var_Value = "nuevo"
                b.Update()
                Assert.Equal("nuevo", New CLS_SESSVARS_DET(session.Session_Id, "B").Var_Value)
                ' findBy returns an array, here with the three variables of the session.
                Assert.Equal(3, CLS_SESSVARS_DET.findBy(New CLS_SESSVARS_DET With {.Session_Id = session.Session_Id}).Length)

                session.Session_Status = 2
                Assert.Equal(1, session.Update())
                Assert.Equal(2, New CLS_SESSVARS_HDR(session.Session_Id).Session_Status)
                ' ClearVariables returns the number of variables removed: 3.
                Assert.Equal(3, CLS_SESSVARS_DET.ClearVariables(session.Session_Id))
                ' With no variables left, findBy returns Nothing, not an empty array.
                Assert.Null(CLS_SESSVARS_DET.findBy(New CLS_SESSVARS_DET With {.Session_Id = session.Session_Id}))
                Assert.Equal(1, session.Delete())
                ' A Nothing example also gives Nothing rather than throwing.
                Assert.Null(CLS_SESSVARS_HDR.findBy(Nothing))
            End Sub)
    End Sub

    <Fact>
    Public Sub Subset_WithTwoProcesses_InsertedReadUpdated_AndItsProcessesDeleted()
        Dim subsets As New CLS_Subset()
        ' Only AllowNew is set, so AllowEdit must read back False. The title carries an
        ' apostrophe.
        Dim info As New InternalBooks.CLS_SubsetInfo With {.Code = "SS80", .Title = "Subset O'80", .SourceType = InternalBooks.CLS_SubsetInfo.eSubSetSourceType.View, .SourceId = 4, .AllowNew = True, .RelationShipFieldDet = "NUM_DOC"}
        info.Processes.Add(New InternalBooks.CLS_SubsetProcessInfo With {.ProcessName = "Uno", .FullPath = "c:\p\uno.exe", .Parameters = "a=1", .Visible = True})
        ' The second process sets only its name and UpdateAfterExecution, so its other fields keep
        ' their defaults.
        info.Processes.Add(New InternalBooks.CLS_SubsetProcessInfo With {.ProcessName = "Dos", .UpdateAfterExecution = True})
        Dim id As Integer = subsets.Insert(info)

        Dim read As InternalBooks.CLS_SubsetInfo = subsets.GetSubSetConfiguration("SS80")
        Assert.Equal(id, read.Id)
        Assert.Equal("Subset O'80", read.Title)
        Assert.Equal(InternalBooks.CLS_SubsetInfo.eSubSetSourceType.View, read.SourceType)
        Assert.True(read.AllowNew)
        Assert.False(read.AllowEdit)
        ' The order of processes read back is not fixed, so the names are sorted before comparing.
        Assert.Equal({"Dos", "Uno"}, read.Processes.Select(Function(p) p.ProcessName).OrderBy(Function(n) n).ToArray())
        Dim uno As InternalBooks.CLS_SubsetProcessInfo = read.Processes.Single(Function(p) p.ProcessName = "Uno")
        ' The parameters were stored as "a=1" and read back upper-cased as "A=1".
        Assert.Equal("A=1", uno.Parameters)
        Assert.True(uno.Visible)
        Assert.False(uno.UpdateAfterExecution)

        read.Title = "Cambiado"
        read.Processes.Remove(uno)
        ' Removing "Uno" from the list and calling Update deletes that process from storage.
        ' Update reports 1.
        Assert.Equal(1, subsets.Update(read))
        Dim updated As InternalBooks.CLS_SubsetInfo = subsets.GetSubSetConfiguration(id)
        Assert.Equal("Cambiado", updated.Title)
        Assert.True(Assert.Single(updated.Processes).UpdateAfterExecution)
        Assert.Equal(id, Assert.Single(subsets.FindBy(New InternalBooks.CLS_SubsetInfo With {.Code = "SS80"})).Id)

        ' Removes every process of the subset. GetSubsetProcessList then returns an empty list,
        ' not Nothing.
        subsets.DeleteProcess(id)
        Assert.Empty(subsets.GetSubsetProcessList(id))
        Assert.Throws(Of Exception)(Function() subsets.Insert(Nothing))
    End Sub

    <Fact>
    Public Sub Book_isReservedName_MatchesTheFixedFieldsOfABooksTables()
        ' Leading and trailing spaces and letter case are ignored: " num_doc " counts as a
        ' reserved name.
        Assert.True(CLS_Book.isReservedName(" num_doc "))
        Assert.True(CLS_Book.isReservedName("Concatenado"))
        Assert.False(CLS_Book.isReservedName("DESCRIPCION"))
    End Sub

End Class

''' <summary>eBOOK/DataLayer/Facturak: the invoicing settings, the invoice series and the vouchers waiting to be posted.</summary>
<Collection("StandIn")>
Public Class FacturakTests

    ''' <summary>Id of a second voucher book, registered by the tests as a configured system has it.</summary>
    Private Const PaymentBookId As Integer = 18002

    ''' <summary>
    ''' Shared so the Shared helpers of this class can use it.
    ''' </summary>
    Private Shared ReadOnly Property SystemDb As String
        Get
            Return [GLOBAL].CONFIG.SystemConnectionString
        End Get
    End Property

    ''' <summary>Inserts one row: the values bound, in order, to the listed columns.</summary>
    Private Shared Sub Insert(ByVal table As String, ByVal columns As String, ByVal ParamArray values() As Object)
        ' The column names are trimmed and also used as parameter names, e.g. "ID, BookId" gives
        ' @ID and @BookId. A name that is not a valid parameter name breaks the insert.
        Dim names As String() = columns.Split(","c).Select(Function(n) n.Trim()).ToArray()
        ' Table and column names are concatenated into the SQL, and only the values are bound.
        ' "ID, BookId" becomes VALUES (@ID, @BookId).
        Using connection As New SqlConnection(SystemDb), command As New SqlCommand(String.Format("INSERT INTO {0} ({1}) VALUES (@{2})", table, columns, String.Join(", @", names)), connection)
            For i As Integer = 0 To values.Length - 1
                ' Nothing is bound as DBNull.Value so the column gets NULL. AddWithValue infers
                ' each parameter's SQL type from the .NET value.
                command.Parameters.AddWithValue("@" & names(i), If(values(i), DBNull.Value))
            Next
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub Clear(ByVal ParamArray tables() As String)
        For Each table As String In tables
            ' Deletes every row of each table, so each test starts from empty tables.
            DataAccess.SqlHelper.ExecuteNonQuery("DELETE FROM " & table, SystemDb)
        Next
    End Sub

    ''' <summary>
    ''' The order here must match the values passed to Insert for the settings table.
    ''' </summary>
    Private Const SettingsColumns As String = "ID, CFDVersion, GenerarConFechaDeSistema, FechaContabilizacion, ModoAgenciasAuto, PSECFDI, CFDIEnProduccion, UserName, ValidateforWebService, AppendTaxAlways, GenericPDF, SeriePAGDefault, CuentaPagoDefault"

    <Fact>
    Public Sub GeneralConfig_ReadsTheStoredSettingsRow_NullsAndZerosKeepWhatTheCallerHad()
        Dim dal As New Facturak.CLS_GeneralConfigDAL()
        Clear("eFact_GralConfig_Enc")
        ' Stored values: version 40; system-date flag, posting flag and production flag 1;
        ' agencies and web-service validation 0; PSECFDI and AppendTaxAlways NULL; user " pac01 "
        ' with spaces.
        Insert("eFact_GralConfig_Enc", SettingsColumns, 1, 40, 1, 1, 0, Nothing, 1, " pac01 ", 0, Nothing, True, 201, "CP-01")
        Dim first As Facturak.CLS_GeneralConfigInfo = dal.GetGeneralConfiguracion()
        Assert.Equal(1, first.Id)
        Assert.Equal(Facturak.CLS_GeneralConfigInfo.eCFDVersion.CFDI40, first.CFDVersion)
        ' GenerarConFechaDeSistema = 1 surfaces as MostrarFhaGenerarCFD True.
        Assert.True(first.MostrarFhaGenerarCFD)
        Assert.True(first.FechaContabilizacion)
        Assert.False(first.ModoAgenciasAuto)
        ' PSECFDI was NULL, yet reads UUID.
        Assert.Equal(Facturak.CLS_GeneralConfigInfo.ePSECFDI.UUID, first.PSECFDI)
        Assert.True(first.CFDIEnProduccion)
        ' The stored " pac01 " comes back trimmed.
        Assert.Equal("pac01", first.UserName)
        ' Password has no column in the seeded row and reads as String.Empty rather than Nothing.
        Assert.Equal(String.Empty, first.Password)
        Assert.False(first.ValidateforWebService)
        Assert.True(first.ValidateXMLforWebService)
        ' AppendTaxAlways was NULL in the row but reads True on a fresh info.
        Assert.True(first.AppendTaxAlways)
        Assert.True(first.GenericPDF)
        Assert.Equal(201, first.SeriePAGDefault)
        Assert.Equal("CP-01", first.CuentaPagoDefault)

        Clear("eFact_GralConfig_Enc")
        ' Second row: version NULL, both date flags 0, agencies 1, PSECFDI 1, production 0,
        ' validation 1, AppendTaxAlways False, GenericPDF NULL, account NULL.
        Insert("eFact_GralConfig_Enc", SettingsColumns, 2, Nothing, 0, 0, 1, 1, 0, "pac02", 1, False, Nothing, 202, Nothing)
        ' The caller's info already has CFDIEnProduccion and GenericPDF True, to see which stored
        ' values override them.
        Dim given As New Facturak.CLS_GeneralConfigInfo With {.CFDIEnProduccion = True, .GenericPDF = True}
        Dim second As Facturak.CLS_GeneralConfigInfo = dal.GetGeneralConfiguracion(given)
        ' The overload fills the info it was given and returns that same instance.
        Assert.Same(given, second)
        Assert.Equal(2, second.Id)
        Assert.False(second.MostrarFhaGenerarCFD)
        Assert.False(second.FechaContabilizacion)
        Assert.True(second.ModoAgenciasAuto)
        ' A stored PSECFDI of 1 also maps to UUID.
        Assert.Equal(Facturak.CLS_GeneralConfigInfo.ePSECFDI.UUID, second.PSECFDI)
        ' The stored 0 did not overwrite the caller's True: a zero production flag keeps what the
        ' caller had.
        Assert.True(second.CFDIEnProduccion)
        Assert.Equal("pac02", second.UserName)
        Assert.True(second.ValidateforWebService)
        Assert.False(second.AppendTaxAlways)
        ' GenericPDF was NULL and still reads False here, although the caller's True was passed
        ' in.
        Assert.False(second.GenericPDF)
        Assert.Equal(202, second.SeriePAGDefault)
        ' A NULL payment account reads back as String.Empty.
        Assert.Equal(String.Empty, second.CuentaPagoDefault)
    End Sub

    <Fact>
    Public Sub GeneralConfig_RefusesWhenItsBookIsNotRegistered()
        ' Renames the registry entry so the book cannot be found by its name.
        DataAccess.SqlHelper.ExecuteNonQuery("UPDATE p_Bloques SET Nombre_bloq = 'eFact_GralConfig_fuera' WHERE Nombre_bloq = 'eFact_GralConfig'", SystemDb)
        Try
            Dim refused As Exception = Assert.Throws(Of Exception)(Function() New Facturak.CLS_GeneralConfigDAL().GetGeneralConfiguracion())
            ' The read refuses with an Exception naming the missing catalogue rather than
            ' returning an empty configuration.
            Assert.Contains("No se encuentra el catalogo", refused.Message)
        Finally
            ' Restores the registry name even when the assertion fails, because every other
            ' settings test looks the book up by this name.
            DataAccess.SqlHelper.ExecuteNonQuery("UPDATE p_Bloques SET Nombre_bloq = 'eFact_GralConfig' WHERE Nombre_bloq = 'eFact_GralConfig_fuera'", SystemDb)
        End Try
    End Sub

    <Fact>
    Public Sub GeneralConfig_getTransaction_SeesAndUndoesItsOwnChange()
        Dim dal As New Facturak.CLS_GeneralConfigDAL()
        Clear("eFact_GralConfig_Enc")
        Insert("eFact_GralConfig_Enc", SettingsColumns, 3, 40, 0, 0, 0, 1, 0, "antes", 1, True, False, 201, "CP-01")
        ' getTransaction opens a transaction on the settings database for the caller to use and to
        ' end.
        Dim transaction As DataAccess.CLS_SqlCommandWithTransaction = dal.getTransaction()
        DataAccess.SqlHelper.ExecuteNonQuery("UPDATE eFact_GralConfig_Enc SET UserName = 'durante'", transaction.Connection, transaction.Transaction, 0)
        ' A book dataset built with the same transaction sees the uncommitted 'durante' value.
        Dim inside As New Datasets.CLS_BookDataset(Facturak.CLS_GeneralConfigDAL.BookName, String.Empty, transaction)
        Assert.Equal("durante", Assert.Single(inside.HeaderTable.Rows)("UserName"))
        transaction.RollBackTransaction()
        ' After the rollback, a read without the transaction sees 'antes' again.
        Assert.Equal("antes", dal.GetGeneralConfiguracion().UserName)
    End Sub

    ''' <summary>
    ''' Empties the series, the voucher books' names and both voucher books (Comprobante, and a
    ''' second one the tests register); returns the two books' ids.
    ''' </summary>
    Private Shared Function EmptyVoucherBooks() As Integer()
        ' The helper's ExecuteScalar gives Nothing for a NULL OBJECT_ID, so the second voucher
        ' book is created and registered only the first time.
        If DataAccess.SqlHelper.ExecuteScalar("SELECT OBJECT_ID('ComprobantePago_Enc')", SystemDb) Is Nothing Then
            ' Same columns as the standard voucher table, so the pending-voucher query can read
            ' both books alike.
            DataAccess.SqlHelper.ExecuteNonQuery("CREATE TABLE ComprobantePago_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, ID bigint NULL, BookId int NULL, BookName nvarchar(100) NULL, Consecutivo int NULL, Serie nvarchar(25) NULL, Folio nvarchar(40) NULL, RFCEmisor nvarchar(13) NULL, RFCReceptor nvarchar(13) NULL, FechaEmision datetime NULL, Total decimal(18,2) NULL, ContabilizadoIng int NULL, AnioProceso int NULL, MesProceso int NULL, ContabilizadoEgr int NULL)", SystemDb)
            Insert("p_Bloques", "Cve_bloq, Nombre_bloq, NOMBRE_ALT", PaymentBookId, "ComprobantePago", "ComprobantePago_Enc")
        End If
        ' Series, book names and both voucher tables are emptied on every call, so each test
        ' controls all the rows these queries see.
        Clear("tbSerie_Enc", "tbBook_Enc", "Comprobante_Enc", "ComprobantePago_Enc")
        ' Element 0 is the standard voucher book's id, looked up by name, and element 1 is the
        ' second book's fixed id.
        Return {New CLS_Conf_Bloq().GetBookId("Comprobante"), PaymentBookId}
    End Function

    Private Const SeriesColumns As String = "SerieId, BookId, IsActiva"

    <Fact>
    Public Sub Operacion_GetComprobantesXContabilizar_GivesTheVouchersOfTheMonthWhoseIncomeIsPostedAndExpenseNot()
        Dim books As Integer() = EmptyVoucherBooks()
        Insert("tbSerie_Enc", SeriesColumns, 1, books(0), True)
        Insert("tbSerie_Enc", SeriesColumns, 201, books(1), True)
        Const Voucher As String = "ID, BookId, BookName, Consecutivo, Serie, Folio, RFCEmisor, RFCReceptor, FechaEmision, Total, ContabilizadoIng, AnioProceso, MesProceso, ContabilizadoEgr"
        ' Income posted and expense not, in month 3 of the requested year: expected in the result.
        Insert("Comprobante_Enc", Voucher, 1, books(0), "Comprobante", 1, "A", "A-1", "AAA010101AAA", "XAXX010101000", New Date(2026, 3, 2), 116.5D, 1, 2026, 3, 0)
        ' Expense already posted as well, so it must be left out.
        Insert("Comprobante_Enc", Voucher, 2, books(0), "Comprobante", 2, "A", "A-2", "AAA010101AAA", "XAXX010101000", New Date(2026, 3, 3), 50D, 1, 2026, 3, 1)
        ' Same posting flags as the first voucher but in month 4, so the month filter must exclude
        ' it.
        Insert("Comprobante_Enc", Voucher, 3, books(0), "Comprobante", 3, "A", "A-3", "AAA010101AAA", "XAXX010101000", New Date(2026, 4, 1), 10D, 1, 2026, 4, 0)
        ' A voucher in the second book, in month 3 and pending. It shows that every book with a
        ' series is searched, not just the standard one.
        Insert("ComprobantePago_Enc", Voucher, 7, books(1), "ComprobantePago", 1, "P", "P-1", "AAA010101AAA", "XEXX010101000", New Date(2026, 3, 9), 200D, 1, 2026, 3, 0)

        Dim seriesBooks As ArrayList = New Facturak.CLS_SerieDAL().GetSeriesBookIds()
        ' Takes the series' book ids, a year and a month, and returns the pending vouchers of all
        ' those books together.
        Dim pending As DataTable = New Facturak.CLS_OperacionDAL().GetComprobantesXContabilizar(seriesBooks, 2026, 3)

        Assert.Equal({"A-1", "P-1"}, pending.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Folio"))).OrderBy(Function(f) f).ToArray())
        Dim payment As DataRow = pending.Select("Folio = 'P-1'").Single()
        Assert.Equal(books(1), CInt(payment("BookId")))
        Assert.Equal("XEXX010101000", payment("RFCReceptor"))
        ' The payment row keeps its own book id, receiver and total, so rows from each book are
        ' returned unaltered.
        Assert.Equal(200D, CDec(payment("Total")))
    End Sub

    <Fact>
    Public Sub Serie_GivesEachSeriesBookOnce_AndTheActivePaymentSeriesWithTheirBooksNames()
        Dim books As Integer() = EmptyVoucherBooks()
        Insert("tbSerie_Enc", SeriesColumns, 1, books(0), True)
        Insert("tbSerie_Enc", SeriesColumns, 250, books(0), True)
        Insert("tbSerie_Enc", SeriesColumns, 201, books(1), True)
        Insert("tbSerie_Enc", SeriesColumns, 202, books(1), False)
        Insert("tbSerie_Enc", SeriesColumns, 300, books(1), True)
        ' A series with no book. GetSeriesBookIds must not return it, but it still shows among
        ' payment series below.
        Insert("tbSerie_Enc", SeriesColumns, 210, Nothing, True)
        ' Only the second book gets a name, so the names come from tbBook_Enc and can be missing.
        Insert("tbBook_Enc", "BookId, BookName", books(1), "Pagos")
        Dim series As New Facturak.CLS_SerieDAL()

        ' Two series point at book 0 and three at book 1. Each id is returned once and the null
        ' book is dropped.
        Assert.Equal(books.OrderBy(Function(b) b).ToArray(), series.GetSeriesBookIds().Cast(Of Integer)().OrderBy(Function(b) b).ToArray())

        Dim payment As DataRow() = series.GetSeriesPAG().Rows.Cast(Of DataRow)().ToArray()
        ' Of the active series, the test expects 201, 250 and 210, in exactly that order, and not
        ' 1, 300 or the inactive 202. A change to the query's order breaks this.
        Assert.Equal({201, 250, 210}, payment.Select(Function(r) CInt(r("SerieId"))).ToArray())
        Assert.Equal("Pagos", payment(0)("BookName"))
        ' Series 250 belongs to a book with no entry in tbBook_Enc, so its BookName is DBNull: the
        ' name lookup keeps series that have no name.
        Assert.True(IsDBNull(payment(1)("BookName")))
        ' Series 210 comes back with a DBNull BookId rather than being dropped.
        Assert.True(IsDBNull(payment(2)("BookId")))
    End Sub

End Class

''' <summary>eBOOK/DataLayer: reports (BW_REPORTES, CONF_REPORTES), their questions and procedures, dashboards and workspaces.</summary>
<Collection("StandIn")>
Public Class ReportTests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    <Fact>
    Public Sub BaseConfReportes_InsertsReadsUpdatesSearchesAndRetiresReports()
        ' This class takes its connection string from the property, so it is set before any call.
        Dim dal As New CLS_BaseConf_ReportesDAL With {.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString}
        dal.Insert(New CLS_ReportInfo With {.Name = "Ventas O'Neil", .Description = "Ventas del mes", .ReportType = 2, .SQLStatement = "SELECT 1", .GenerateXls = True, .BookWorkSpaceId = 4})
        dal.Insert(New CLS_ReportInfo With {.Name = "Compras B50", .Description = "Compras", .ReportType = 3})

        ' Reports are looked up by name to get the id the inserts did not return.
        Dim id As Integer = dal.GetId("Ventas O'Neil")
        Dim byId As CLS_ReportInfo = dal.GetReport(id)
        Assert.Equal("Ventas O'Neil", byId.Name)
        Assert.Equal(2, byId.ReportType)
        ' Neither flag is set to False, and IsActive is True by default.
        Assert.True(byId.GenerateXls AndAlso byId.IsActive)
        Assert.Equal(dal.GetId("Compras B50"), dal.GetReport("Compras B50").Id)

        byId.Description = "Ventas de la semana"
        dal.Update(byId)
        ' "semana" matches only part of the changed description, and the workspace id 4 narrows
        ' the result.
        Assert.Equal(id, Assert.Single(dal.FindBy(New CLS_ReportInfo With {.Description = "semana", .BookWorkSpaceId = 4})).Id)

        Assert.False(dal.HasQuestion(id))
        ' An active question row ('A') whose QCC_ID is the report id is what HasQuestion looks
        ' for.
        Exec("INSERT INTO BW_PREGUNTASCORTAS_CAT_PREGUNTA (QCC_ID, QCC_ACTIVO) VALUES (@p0, 'A')", id)
        Assert.True(dal.HasQuestion(id))

        ' After the logical delete the lookup by id gives Nothing, the lookup by name still
        ' returns the report marked inactive, and GetId gives 0.
        dal.DeleteLogic(id)
        Assert.Null(dal.GetReport(id))
        Assert.False(dal.GetReport("Ventas O'Neil").IsActive)
        Assert.Equal(0, CInt(dal.GetId("Ventas O'Neil")))
        ' FindBy(Nothing) throws here, unlike CLS_CONF_REPORTES.FindBy, which returns Nothing.
        Assert.Throws(Of Exception)(Function() dal.FindBy(Nothing))
    End Sub

    <Fact>
    Public Sub ConfReportes_KeepsLongTextsWhole_AndSearchesUpdatesAndRetiresReports()
        ' 8003 characters, more than a single 4000- or 8000-character field holds, so storage must
        ' keep the whole text.
        Dim longText As String = New String("a"c, 4000) & New String("b"c, 4000) & "fin"
        Dim first As New CLS_CONF_REPORTES With {.Nombre = "Cartera 58", .Cadena = longText, .SentenciaSql = "SELECT 58", .Basico = True, .StoredProc = "usp_RPT_CARTERA"}
        first.Insert()
        Dim second As New CLS_CONF_REPORTES With {.Nombre = "Cobranza 58", .SentenciaSql = "SELECT 59"}
        second.Insert()

        Dim id As Integer = CLS_CONF_REPORTES.GetId("Cartera 58")
        ' The constructor with an id loads the report. The text must come back equal to all 8003
        ' characters.
        Dim byId As New CLS_CONF_REPORTES(id)
        Assert.Equal(longText, byId.Cadena)
        Assert.Equal("SELECT 58", byId.SentenciaSql)
        Assert.Equal("usp_RPT_CARTERA", byId.StoredProc)
        Assert.Equal(CLS_CONF_REPORTES.GetId("Cobranza 58"), New CLS_CONF_REPORTES("Cobranza 58").Id)

        byId.Tablero = 7
        byId.Update()
        ' The board number 7 set before Update, together with Basico, finds only this report.
        Assert.Equal(id, Assert.Single(CLS_CONF_REPORTES.FindBy(New CLS_CONF_REPORTES With {.Basico = True, .Tablero = 7})).Id)

        Assert.False(byId.HasQuestion())
        ' A CONF_FORMULS row with Estatus 1 for the report makes HasQuestion True.
        Exec("INSERT INTO CONF_FORMULS (ReportId, Estatus) VALUES (@p0, 1)", id)
        Assert.True(byId.HasQuestion())

        byId.DeleteLogic()
        ' After DeleteLogic the report is no longer found by its name.
        Assert.Null(CLS_CONF_REPORTES.FindBy(New CLS_CONF_REPORTES With {.Nombre = "Cartera 58"}))
        ' A Nothing example gives Nothing rather than an exception.
        Assert.Null(CLS_CONF_REPORTES.FindBy(Nothing))
    End Sub

    <Fact>
    Public Sub ReportQuestions_AddsReadsUpdatesAndDeletesTheQuestionsOfAReport()
        Dim dal As New CLS_ReportQuestionDAL()
        Dim ids As New List(Of Integer)
        For Each q In {New CLS_ReportQuestionInfo With {.ReportId = 78, .FilterName = "Cliente", .FilterPrompt = "¿Cliente?", .FieldType = "TEXT", .FieldName = "Nombre", .FieldTable = "Clientes", .CompareOperator = "LIKE"},
                       New CLS_ReportQuestionInfo With {.ReportId = 78, .FilterName = "Sucursal", .FieldType = "SELECT", .HelpId = 5, .Obligatorio = True},
                       New CLS_ReportQuestionInfo With {.ReportId = 78, .FilterName = "Desde", .FieldType = "DATE", .DefaultValue = "O'Day"}}
            ' Insert returns the new question's id. All three ids must be distinct and positive.
            ids.Add(dal.Insert(q))
        Next
        Assert.Equal(3, ids.Distinct().Count())
        Assert.True(ids.All(Function(i) i > 0))

        Dim read As CLS_ReportQuestionInfo = dal.GetVariable(ids(2))
        Assert.Equal("Desde", read.FilterName)
        ' The default value's apostrophe checks quoting on insert and read.
        Assert.Equal("O'Day", read.DefaultValue)
        Assert.True(dal.GetVariable(ids(1)).Obligatorio)
        Assert.Equal(3, dal.FindBy(New CLS_ReportQuestionInfo With {.ReportId = 78}).Count)
        ' Type and help id together match only the "Sucursal" question, and help id with report id
        ' does so as well.
        Assert.Equal(ids(1), Assert.Single(dal.FindBy(New CLS_ReportQuestionInfo With {.FieldType = "SELECT", .HelpId = 5})).Id)
        Assert.Equal(ids(1), Assert.Single(dal.FindBy(New CLS_ReportQuestionInfo With {.HelpId = 5, .ReportId = 78})).Id)

        read.FilterPrompt = "¿Desde cuándo?"
        ' Update reports one row changed for the question it was given.
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("¿Desde cuándo?", dal.GetVariable(ids(2)).FilterPrompt)

        dal.Delete(ids(0))
        Assert.Equal(2, dal.FindBy(New CLS_ReportQuestionInfo With {.ReportId = 78}).Count)
        ' Reading a deleted question throws instead of returning Nothing.
        Assert.Throws(Of Exception)(Function() dal.GetVariable(ids(0)))
    End Sub

    <Fact>
    Public Sub SessWorkSpace_SavesReadsUpdatesAndFindsSessions()
        ' 2100 characters, longer than the 2000-character pieces the workspace text is split into,
        ' so it is stored in more than one piece.
        Dim longChain As String = New String("c"c, 2000) & New String("d"c, 100)
        Dim first As New CLS_SessWorkSpace With {.WsReport_Id = 79, .User_Ini = "ABC", .Chain = longChain, .SqlStatement = "SELECT 'x'", .Actual_Prompts = "p1"}
        ' Insert returns the new session's id, used below to load it.
        Dim id As Integer = first.Insert()
        Dim second As New CLS_SessWorkSpace With {.WsReport_Id = 79, .User_Ini = "XYZ", .Filter_Selection = "f"}
        Dim id2 As Integer = second.Insert()
        Assert.NotEqual(id, id2)

        Dim read As New CLS_SessWorkSpace(id)
        ' The split text comes back joined and equal to the original.
        Assert.Equal(longChain, read.Chain)
        Assert.Equal("SELECT 'x'", read.SqlStatement)

        read.Aditional_Info1 = "revisado"
        Assert.Equal(1, read.Update())
        Assert.Equal("revisado", New CLS_SessWorkSpace(id).Aditional_Info1)
        ' Both sessions of report 79 are found, and User_Ini then picks the one saved by "XYZ".
        Assert.Equal(2, CLS_SessWorkSpace.FindBy(New CLS_SessWorkSpace With {.WsReport_Id = 79}).Count)
        Assert.Equal(id2, Assert.Single(CLS_SessWorkSpace.FindBy(New CLS_SessWorkSpace With {.User_Ini = "XYZ"})).Id)
        ' Loading an id that does not exist throws.
        Assert.Throws(Of Exception)(Function() New CLS_SessWorkSpace(id2 + 1000))
        ' A space that falls on the 2000-character split survives the round trip.
        Dim spaced As String = New String("a"c, 1999) & " FROM b"
        ' The 2000th character is the space, so the first piece ends in it. Reading back must not
        ' trim it.
        Assert.Equal(spaced, New CLS_SessWorkSpace(New CLS_SessWorkSpace With {.WsReport_Id = 80, .User_Ini = "ABC", .SqlStatement = spaced}.Insert()).SqlStatement)
    End Sub

    <Fact>
    Public Sub ConfReportesDAL_RefusesBadNames_DeploysTheReportProcedureWithOneParameterPerQuestion_AndClearsQuestionsAndFiles()
        Dim dal As New CLS_Conf_ReportesDAL With {.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString}
        ' A name of only spaces is refused with the library's "empty name" text as the whole
        ' message.
        Assert.Equal(LORVAVEX.MINETRA.CoreFoundation.p.Report_Name_Cant_be_empty, Assert.Throws(Of Exception)(Function() dal.Insert(New CLS_ReportInfo With {.Name = "  "})).Message)
        ' The query uses four parameters. The deployed procedure below must declare them from the
        ' report's questions.
        dal.Insert(New CLS_ReportInfo With {.Name = "SaldosJ60", .SQLStatement = "SELECT @Cliente + '|' + CAST(@Sucursal AS varchar(10)) + '|' + CAST(@Pagado AS varchar(1)) + '|' + CONVERT(varchar(10), @Desde, 120)"})
        dal.Insert(New CLS_ReportInfo With {.Name = "OtroJ60"})
        ' A second report with the same name is refused with this exact message.
        Assert.Equal("Ya existe un reporte con el nombre 'SaldosJ60'.", Assert.Throws(Of Exception)(Function() dal.Insert(New CLS_ReportInfo With {.Name = "SaldosJ60"})).Message)

        Dim report As CLS_ReportInfo = Assert.Single(dal.FindBy(New CLS_ReportInfo With {.Name = "SaldosJ60"}))
        Dim questions As New CLS_ReportQuestionDAL()
        For Each q In {"Cliente:TEXT", "Sucursal:SELECT", "Pagado:CHECKBOX", "Desde:DATE"}
            ' Types TEXT, SELECT, CHECKBOX and DATE. Their order sets the procedure's parameter
            ' order.
            questions.Insert(New CLS_ReportQuestionInfo With {.ReportId = report.Id, .FilterName = q.Split(":"c)(0), .FieldType = q.Split(":"c)(1)})
        Next

        ' Returns True once the procedure is created from the report's SQL and its questions, and
        ' stores its name on the report.
        Assert.True(dal.UpdateBaseStoredProcedure(report))
        ' The name is "usp_RPT_" followed by the report name upper-cased.
        Assert.Equal("usp_RPT_SALDOSJ60", report.StoredProcedure)
        Assert.Equal("usp_RPT_SALDOSJ60", dal.GetReport(report.Id).StoredProcedure)
        ' The positional call binds text, number, bit and date in question order. The query joins
        ' them with '|'.
        Assert.Equal("ACME|3|1|2024-01-02", Exec("EXEC usp_RPT_SALDOSJ60 'ACME', 3, 1, '2024-01-02'"))
        ' A fifth argument is rejected by SQL Server, so the procedure declares one parameter per
        ' question and no more.
        Assert.ThrowsAny(Of SqlException)(Function() Exec("EXEC usp_RPT_SALDOSJ60 'ACME', 3, 1, '2024-01-02', 5"))

        Dim previousUser = [GLOBAL].gUsuario
        Try
            [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "jperez", .Iniciales = "JP"}
            ' The name adds "__" and the signed-in user's initials to "usp_RPT_" plus the
            ' upper-cased name.
            Assert.Equal("usp_RPT_RESUMEN__JP", dal.CreateStoredProcedure("Resumen", "SELECT 1"))
            ' A second call with the same name returns the same procedure name and replaces its
            ' body: running it gives 2, from the second SQL.
            Assert.Equal("usp_RPT_RESUMEN__JP", dal.CreateStoredProcedure("Resumen", "SELECT 2"))
            Assert.Equal(2, CInt(Exec("EXEC usp_RPT_RESUMEN__JP")))
        Finally
            ' Puts the previous user back whatever the assertions did.
            [GLOBAL].gUsuario = previousUser
        End Try

        ' ClearQuestions returns how many questions it removed: the four added above.
        Assert.Equal(4, dal.ClearQuestions(report))
        Assert.Empty(questions.FindBy(New CLS_ReportQuestionInfo With {.ReportId = report.Id}))
        Exec("INSERT INTO BW_REP_ARCHIVOS (BW_REP_ID, BW_RA_NOMBRE) VALUES (@p0, 'a.pdf'), (@p0, 'b.pdf')", report.Id)
        ' Two file rows removed the first time and none the second, so the count is of rows
        ' actually deleted.
        Assert.Equal(2, dal.CleanReportFileAttach(report.Id))
        Assert.Equal(0, dal.CleanReportFileAttach(report.Id))
    End Sub

    <Fact>
    Public Sub Report_DeploysItsProcedureFromItsParameters_FindsReports_AndRefusesANameWhoseProcedureExists()
        ' The SQL names @LoteB, @LoteA and @ENDFecha, which are built from the parameters below,
        ' not from the question table.
        Dim report As New CLS_Report With {.Nombre = "Inventario77", .SentenciaSql = "SELECT @Almacen + '|' + CAST(@LoteB AS varchar(10)) + '|' + CAST(@LoteA AS varchar(10)) + '|' + CONVERT(varchar(10), @ENDFecha, 120)"}
        report.Insert()
        Dim other As New CLS_Report With {.Nombre = "Existencias77", .SentenciaSql = "SELECT 1"}
        other.Insert()
        report.Id = CLS_CONF_REPORTES.GetId("Inventario77")
        ' CADENAS gives one text parameter. ENTEROS gives a B/A pair, DATE gives a BEGIN/END pair,
        ' and OTRO adds nothing.
        For Each parameter In {"CADENAS:Almacen", "ENTEROS:Lote", "DATE:Fecha", "OTRO:Ignorado"}
            Exec("INSERT INTO CONF_REPORTES_PARAMETROS (ID_REPORT, PARAMETER, PARAM_NAME) VALUES (@p0, @p1, @p2)", report.Id, parameter.Split(":"c)(0), parameter.Split(":"c)(1))
        Next

        ' Deploys usp_RPT_ plus the upper-cased name from the report's SQL and its parameters.
        report.UpdateBaseStoredProcedure()
        ' The named call shows the five parameters: Almacen, LoteB, LoteA, BEGINFecha and
        ' ENDFecha.
        Assert.Equal("A1|5|9|2024-03-31", Exec("EXEC usp_RPT_INVENTARIO77 @Almacen = 'A1', @LoteB = 5, @LoteA = 9, @BEGINFecha = '2024-03-01', @ENDFecha = '2024-03-31'"))
        report.SentenciaSql = "SELECT 'otra version'"
        ' Redeploying with new SQL replaces the procedure. The positional call confirms the same
        ' five parameters in that order.
        report.UpdateBaseStoredProcedure()
        Assert.Equal("otra version", Exec("EXEC usp_RPT_INVENTARIO77 'A1', 1, 2, NULL, NULL"))

        Dim found As CLS_Report = Assert.Single(CLS_Report.FindBy(New CLS_Report With {.Nombre = "Inventario77"}))
        Assert.Equal(report.Id, found.Id)
        Assert.Equal("Inventario77", found.Nombre)
        ' An empty example returns every report. Two of them end in "77".
        Assert.Equal(2, CLS_Report.FindBy(New CLS_Report()).Where(Function(r) r.Nombre.EndsWith("77")).Count())

        ' "inventario77" differs only in case. Its procedure name would match the existing one, so
        ' the insert is refused.
        Assert.Throws(Of Exception)(Function() New CLS_Report With {.Nombre = "inventario77"}.Insert())
        ' A name of a single space is refused as well.
        Assert.Throws(Of Exception)(Function() New CLS_Report With {.Nombre = " "}.Insert())
    End Sub

    <Fact>
    Public Sub WSMaxDetail_SavesReadsAndUpdatesTheDetailOfAWorkspace_ForAKnownUserOnly()
        ' Codigo U84 is the value that the update below stamps as reviewer for the login 'mlopez'.
        Exec("INSERT INTO Gen_Usuarios (Codigo, Usuario_ID, Su_Login) VALUES ('U84', 84, 'mlopez')")
        Dim previousUser = [GLOBAL].gUsuario
        Try
            [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "mlopez", .Iniciales = "ML"}
            ' insert returns the new row's id. It needs the signed-in login to exist in
            ' Gen_Usuarios.
            Dim id As Integer = New CLS_WSMAXDETAIL With {.WS_Id = 841, .DetailBookId = 5, .DetailViewId = 6, .NumDocColumn = "NUM_DOC"}.insert()
            Dim id2 As Integer = New CLS_WSMAXDETAIL With {.WS_Id = 842, .DetailBookId = 7, .NumDocColumn = "FOLIO"}.insert()
            Assert.True(id > 0 AndAlso id2 > id)

            ' The constructor is given the workspace id (841), not the row id, and loads that
            ' workspace's detail.
            Dim read As New CLS_WSMAXDETAIL(841)
            Assert.Equal(id, read.Id)
            Assert.Equal(5, read.DetailBookId)
            Assert.Equal("NUM_DOC", read.NumDocColumn)
            Assert.Equal("FOLIO", New CLS_WSMAXDETAIL(842).NumDocColumn)

            read.DetailViewId = 9
            ' update reports one row and stores the new view id.
            Assert.Equal(1, read.update())
            Assert.Equal(9, New CLS_WSMAXDETAIL(841).DetailViewId)
            ' The update stamps Reviewed_by with the user's Codigo and sets Date_Confirmed.
            Assert.Equal("U84", Exec("SELECT Reviewed_by FROM WSMaxDetail_Sist WHERE Id = @p0 AND Date_Confirmed IS NOT NULL", id))

            [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "nadie", .Iniciales = "NN"}
            ' A login with no Gen_Usuarios row makes insert return 0 and write nothing. Only the
            ' two rows saved earlier are counted.
            Assert.Equal(0, New CLS_WSMAXDETAIL With {.WS_Id = 843}.insert())
            Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM WSMaxDetail_Sist WHERE WS_id IN (841, 842, 843)")))
        Finally
            [GLOBAL].gUsuario = previousUser
        End Try
    End Sub

    <Fact>
    Public Sub WorkSpace_BuildsAndRebuildsItsTableFromAQuery_AndListsTheWorkspaceCatalogues()
        Exec("CREATE TABLE WS85_Ventas (Region NVARCHAR(20), Importe DECIMAL(12,2))")
        Exec("INSERT INTO WS85_Ventas (Region, Importe) VALUES ('Norte', 10), ('Sur', 5), ('Norte', 2.5)")
        Const query As String = "SELECT Region, SUM(Importe) AS Total FROM WS85_Ventas GROUP BY Region"

        ' Creates table WS85 from the query's result. Norte sums 10 + 2.5 = 12.5 and Sur 5, so
        ' there are 2 rows.
        CLS_WorkSpace.BuildTable(query, "WS85")
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM WS85")))
        Assert.Equal(12.5D, CDec(Exec("SELECT TOTAL FROM WS85 WHERE REGION = 'Norte'")))
        ' The built table has only the query's columns, with no added Id column.
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'WS85' AND COLUMN_NAME = 'Id'")))

        Dim previousUser = [GLOBAL].gUsuario
        Try
            [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "jperez", .Iniciales = "JP"}
            Exec("INSERT INTO WS85_Ventas (Region, Importe) VALUES ('Este', 1)")
            ' Rebuilding needs a signed-in user and refills the table from the query, which now
            ' finds a third region.
            CLS_WorkSpace.ReBuildTable(query, "WS85")
        Finally
            [GLOBAL].gUsuario = previousUser
        End Try
        Assert.Equal(3, CInt(Exec("SELECT COUNT(*) FROM WS85")))
        ' ConfigReportsColumns holds REGION and TOTAL upper-cased. Exactly two rows after the
        ' build and the rebuild means the columns were not recorded twice.
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM ConfigReportsColumns WHERE table_Name = 'WS85' AND column_Name IN ('REGION', 'TOTAL')")))
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM ConfigReportsColumns WHERE table_Name = 'WS85'")))
        ' A query on a table that does not exist makes BuildTable throw.
        Assert.Throws(Of Exception)(Sub() CLS_WorkSpace.BuildTable("SELECT * FROM NoSuchTable85", "WS85"))

        Exec("INSERT INTO Gen_Maestro (N, Descripción) VALUES ('6', 'Ventas'), ('F', 'Finanzas'), ('Z', 'Interno')")
        ' Of the three rows in Gen_Maestro, the help returns only 'Ventas' and 'Finanzas'. Their
        ' order is not asserted, hence the sort.
        Assert.Equal({"Finanzas", "Ventas"}, CLS_WorkSpace.GetSimpleHelpTable().Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).OrderBy(Function(x) x).ToArray())
        Exec("INSERT INTO gen_WS_Name (WorkSpaceName) VALUES ('Ventas por region')")
        Assert.Equal("Ventas por region", CLS_WorkSpace.GetWorkSpacesAvailable().Rows(0)("WorkSpaceName"))
    End Sub

    <Fact>
    Public Sub EFCONF20_GeneratesDeploysAndRunsItsDashboardProcedure_SummingTheWorkTableByLevels()
        ' Two boards share the report table EF66_CONF, one for book 66 and one for book 67.
        Exec("INSERT INTO EFCONF20 (NOMBRE20, NOMREP20, CVEBLOQ20, DEPTO20, ESTATUS) VALUES ('Ventas66', 'EF66_CONF', 66, 3, 'A'), ('Compras66', 'EF66_CONF', 67, 4, 'A')")
        ' COL_VAR 'WS66' for book 66. With initials JP, the procedure reads the work table
        ' WS66_JP.
        Exec("INSERT INTO EFDT20 (CVEBLOQ20, COL_VAR) VALUES (66, 'WS66')")
        Exec("CREATE TABLE EF66_CONF (ID INT, COL_VAR NVARCHAR(50), COLUMNA INT, ANEXO NVARCHAR(50), C100 NVARCHAR(50), CNIVELD NVARCHAR(50), D100 NVARCHAR(50), DEPARTAMENTO NVARCHAR(50), ENCABEZADO NVARCHAR(100), N_VAR INT, OPER_1 NVARCHAR(20), OPER_2 NVARCHAR(20), OPER_3 NVARCHAR(20), PRINT_ROW BIT, RENGLON INT)")
        ' The 'CONFIG' row holds the operation: header, SUMA and a printed row. The other two rows
        ' name the summed variables, Importe and Cantidad.
        Exec("INSERT INTO EF66_CONF (ID, COL_VAR, COLUMNA, ENCABEZADO, N_VAR, OPER_1, PRINT_ROW, RENGLON) VALUES (1, 'CONFIG', 0, 'Total', 2, 'SUMA', 1, 1), (2, 'Importe', 1, NULL, NULL, NULL, 0, NULL), (3, 'Cantidad', 2, NULL, NULL, NULL, 0, NULL)")
        Exec("CREATE TABLE WS66_JP (Region INT, Producto INT, Importe DECIMAL(12,2), Cantidad INT)")
        ' Region 2 also has a row with a NULL product, which must not yield a key.
        Exec("INSERT INTO WS66_JP (Region, Producto, Importe, Cantidad) VALUES (1, 10, 5, 1), (1, 10, 2.5, 2), (1, 20, 4, 1), (2, 10, 1, 1), (2, NULL, 100, 1)")
        Dim levels As New List(Of CLS_CONF_NIVEL) From {
            New CLS_CONF_NIVEL With {.Columna = "Region", .Tipo = "NOMBRE", .Orden = 1},
            New CLS_CONF_NIVEL With {.Columna = "Producto", .Tipo = "DESCRIPCION", .Orden = 2}}

        Dim board As CLS_EFCONF20 = Assert.Single(CLS_EFCONF20.FindBy(New CLS_EFCONF20 With {.Nombre20 = "Ventas66"}))
        Assert.Equal(2, CLS_EFCONF20.FindBy(New CLS_EFCONF20 With {.NomRep20 = "EF66_CONF"}).Count)
        ' One operation, read from the 'CONFIG' row of the board's report table.
        Dim operation As CLS_DashBoardOperationConfig = Assert.Single(board.GetOperationConfig())
        Assert.Equal("Total", operation.Encabezado)
        Assert.Equal("SUMA", operation.Oper1)
        Assert.True(operation.Print_Row)

        Dim previousUser = [GLOBAL].gUsuario
        Try
            [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "jperez", .Iniciales = "JP"}
            ' Generates, deploys and runs the board's procedure. The key joins the level values:
            ' region 1 and product 10 give "110".
            Dim sums As DataTable = board.LoadSummatoriesFromStoredProcedure(levels)
            ' Region 1, product 10: Importe 5 + 2.5 = 7.5 and Cantidad 1 + 2 = 3. Region 1,
            ' product 20: 4 and 1. Region 2, product 10: 1 and 1. The NULL-product row is absent.
            Assert.Equal({"110|Cantidad|3", "110|Importe|7.5", "120|Cantidad|1", "120|Importe|4", "210|Cantidad|1", "210|Importe|1"},
                         sums.Rows.Cast(Of DataRow)().Select(Function(r) r("CLAVE") & "|" & r("VARIABLE") & "|" & CDec(r("TOTAL")).ToString("0.##", Globalization.CultureInfo.InvariantCulture)).ToArray())

            Exec("INSERT INTO WS66_JP (Region, Producto, Importe, Cantidad) VALUES (2, 10, 9, 4)")
            ' The sums are computed again from the work table, so the new row moves key 210's
            ' Importe from 1 to 1 + 9 = 10.
            sums = board.LoadSummatoriesFromStoredProcedure(levels)
            Assert.Equal(10D, CDec(sums.Select("CLAVE = '210' AND VARIABLE = 'Importe'")(0)("TOTAL")))

            ' Only DESCRIPCION levels: the steps still go into #LASTRES, and the sums come back.
            sums = board.LoadSummatoriesFromStoredProcedure(New List(Of CLS_CONF_NIVEL) From {New CLS_CONF_NIVEL With {.Columna = "Region", .Tipo = "DESCRIPCION", .Orden = 1}, levels(1)})
            Assert.Equal(7.5D, CDec(sums.Select("CLAVE = '110' AND VARIABLE = 'Importe'")(0)("TOTAL")))
            Assert.Equal(10D, CDec(sums.Select("CLAVE = '210' AND VARIABLE = 'Importe'")(0)("TOTAL")))
        Finally
            [GLOBAL].gUsuario = previousUser
        End Try
        ' An id with no board makes the constructor throw.
        Assert.Throws(Of Exception)(Function() New CLS_EFCONF20(board.Id + 1000))
    End Sub

End Class

' Templates, their fields, views, help tables, notes, variables and level configuration.
<Collection("StandIn")>
Public Class TemplateTests

    ''' <summary>
    ''' Takes the fixture so the class joins the collection. It keeps nothing from it.
    ''' </summary>
    Public Sub New(ByVal Fixture As StandInFixture)
    End Sub

    ''' <summary>
    ''' Inserts a template with only a description and a book id (0 if none) and returns the new
    ''' template id.
    ''' </summary>
    Private Shared Function NewTemplate(ByVal description As String, Optional ByVal bookId As Integer = 0) As Integer
        Return New CLS_CONF_DOC With {.Desc_Doc = description, .Cve_Bloq = bookId}.Insert()
    End Function

    <Fact>
    Public Sub ConfDoc_InsertsReadsUpdatesFindsAndDeletesLogicallyTemplates()
        Dim firstId As Integer = New CLS_CONF_DOC With {.Desc_Doc = "tFacturas O'Neil", .Reporte = "rFacturas", .Cve_Bloq = 5601, .Version = "1"}.Insert()
        Dim secondId As Integer = NewTemplate("tRemisiones", 5601)
        Assert.True(firstId > 0)
        Assert.NotEqual(firstId, secondId)

        Dim first As New CLS_CONF_DOC(firstId)
        Assert.Equal("tFacturas O'Neil", first.Desc_Doc)
        Assert.Equal("rFacturas", first.Reporte)
        ' Estatus 'A' and a header panel height of 256 are the defaults, since neither was set.
        Assert.Equal("A"c, first.Estatus)
        Assert.Equal(256, first.Alto_Pnlenc)
        ' The constructor with a description loads the template by name.
        Assert.Equal(secondId, New CLS_CONF_DOC("tRemisiones").Cve_Doc)

        first.Version = "2"
        first.Update()
        Assert.Equal("2", New CLS_CONF_DOC(firstId).Version)
        ' Both templates of book 5601, sorted because FindBy's order is not asserted.
        Assert.Equal({firstId, secondId}, CLS_CONF_DOC.FindBy(New CLS_CONF_DOC With {.Cve_Bloq = 5601}).Select(Function(t) t.Cve_Doc).OrderBy(Function(i) i).ToArray())

        ' DeleteLogic returns True, and the deleted template no longer appears among the book's
        ' templates.
        Assert.True(first.DeleteLogic())
        Assert.Equal(secondId, Assert.Single(CLS_CONF_DOC.FindBy(New CLS_CONF_DOC With {.Cve_Bloq = 5601})).Cve_Doc)
        ' The literal is in yyyymmdd form, which SQL Server reads the same under any language
        ' setting.
        DataAccess.SqlHelper.ExecuteNonQuery("UPDATE CONF_DOC SET ULT_ACC = '20260325 10:30:00' WHERE CVE_DOC = " & secondId, [GLOBAL].CONFIG.SystemConnectionString)
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' es-MX puts the day first. The date searches below must match whatever the thread
            ' culture is.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
            ' FindBy and SimpleHelp_FindBy must both match the stored last-access time exactly to
            ' the second.
            Assert.Equal(secondId, Assert.Single(CLS_CONF_DOC.FindBy(New CLS_CONF_DOC With {.Ult_Acc = New Date(2026, 3, 25, 10, 30, 0)})).Cve_Doc)
            Assert.Equal(secondId, Assert.Single(CLS_CONF_DOC.SimpleHelp_FindBy(New CLS_CONF_DOC With {.Ult_Acc = New Date(2026, 3, 25, 10, 30, 0)})).Cve_Doc)
        Finally
            ' Restores the thread culture so later tests on this thread keep their culture.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' The logically deleted template keeps its row with Estatus 'D'.
        Assert.Equal("D"c, New CLS_CONF_DOC(firstId).Estatus)
        Dim help As DataTable = CLS_CONF_DOC.GetSimpleHelpTable()
        ' The simple help table still lists the deleted template.
        Assert.Equal(1, help.Select("cve_doc = " & firstId).Length)
        ' A Nothing example gives Nothing.
        Assert.Null(CLS_CONF_DOC.FindBy(Nothing))
    End Sub

    <Fact>
    Public Sub DocNum03_AddsReadsUpdatesFindsAndDeletesNumericFields()
        Dim templateId As Integer = NewTemplate("tNumericos")
        ' GetLetter(0) gives "A". ActualizaChecka is set False so the read can show it stored.
        Dim importe As New CLS_Doc_Num03 With {.Cve_Doc = templateId, .Tipo_Sec = "E"c, .Nombre = "IMPORTE", .Nom_Col = "IMPORTE", .Dato_Num = "Importe", .Formula = "B+C", .Letra = CLS_Doc_Num03.GetLetter(0), .ActualizaChecka = False}
        Dim importeId As Integer = importe.Insert()
        ' Llave "S" marks a key field. GetLetter(26) gives "AA", the letter after "Z".
        Dim ivaId As Integer = New CLS_Doc_Num03 With {.Cve_Doc = templateId, .Tipo_Sec = "E"c, .Nombre = "IVA", .Nom_Col = "IVA", .Dato_Num = "I.V.A.", .Llave = "S", .Letra = CLS_Doc_Num03.GetLetter(26)}.Insert()

        Dim loaded As New CLS_Doc_Num03(importeId)
        Assert.Equal("Importe", loaded.Dato_Num)
        Assert.Equal("B+C", loaded.Formula)
        Assert.Equal("A", loaded.Letra)
        ' Width was not set and reads back as 112.
        Assert.Equal(112S, loaded.Width)
        Assert.False(loaded.ActualizaChecka)
        Assert.Equal("AA", New CLS_Doc_Num03(ivaId).Letra)

        loaded.Dato_Num = "Importe de O'Neil"
        loaded.Width = 80
        ' Update reports one row and stores the apostrophe and the new width 80.
        Assert.Equal(1, loaded.Update())
        Dim updated As New CLS_Doc_Num03(importeId)
        Assert.Equal("Importe de O'Neil", updated.Dato_Num)
        Assert.Equal(80S, updated.Width)

        Assert.Equal({importeId, ivaId}, CLS_Doc_Num03.FindBy(New CLS_Doc_Num03 With {.Cve_Doc = templateId}).Select(Function(f) f.Id_Num).OrderBy(Function(i) i).ToArray())
        Assert.Equal(ivaId, Assert.Single(CLS_Doc_Num03.FindBy(New CLS_Doc_Num03 With {.Cve_Doc = templateId, .Nom_Col = "IVA"})).Id_Num)

        ' A key field (Llave 'S') is kept.
        Assert.Equal(0, New CLS_Doc_Num03(ivaId).Delete())
        ' A field that is not a key is deleted and reports 1, leaving only the key field.
        Assert.Equal(1, updated.Delete())
        Assert.Equal(ivaId, Assert.Single(CLS_Doc_Num03.FindBy(New CLS_Doc_Num03 With {.Cve_Doc = templateId})).Id_Num)
    End Sub

    <Fact>
    Public Sub View_FindsListsAndNamesTheViewsOverATemplate()
        Dim templateId As Integer = NewTemplate("tVentas")
        Dim monthlyId As Integer = NewTemplate("vVentas por mes")
        Dim clientId As Integer = NewTemplate("vVentas de O'Neil")
        Dim cancelledId As Integer = NewTemplate("vVentas anuladas")
        For Each view In {Tuple.Create(monthlyId, "vVentas por mes", "1"), Tuple.Create(clientId, "vVentas de O'Neil", "1"), Tuple.Create(cancelledId, "vVentas anuladas", "0")}
            ' Three views of one parent template, one with ESTATUS '0'. Each has its own template
            ' row from NewTemplate.
            Exec("INSERT INTO VIEWS (CVE_DOC, DESC_DOC, PLANTILLAPADRE, ESTATUS, ALTO_PNLENC) VALUES (@p0, @p1, @p2, @p3, 256)", view.Item1, view.Item2, templateId, view.Item3)
        Next

        ' Only the two active views, returned in the order their ids were created.
        Dim found As CLS_VIEW() = New CLS_VIEW().FindBy(New CLS_VIEW With {.PlantillaPadre = templateId, .Estatus = "1"c})
        Assert.Equal({monthlyId, clientId}, found.Select(Function(v) v.Cve_Doc).ToArray())
        Assert.Equal("vVentas de O'Neil", found(1).Desc_Doc)
        ' The help table for the parent lists the same two views in the same order.
        Assert.Equal({monthlyId, clientId}, CLS_VIEW.GetSimpleHelpTable(templateId).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("CVE_DOC"))).ToArray())
        ' The help table of all views also leaves out the inactive one.
        Assert.Empty(CLS_VIEW.GetSimpleHelpTable().Select("CVE_DOC = " & cancelledId))
        ' Spaces around the name are ignored when looking up a view's id.
        Assert.Equal(clientId, CLS_VIEW.GetViewId(" vVentas de O'Neil "))
        ' The inactive view's name gives 0, as an unknown name would.
        Assert.Equal(0, CLS_VIEW.GetViewId("vVentas anuladas"))
    End Sub

    <Fact>
    Public Sub ConfNivel_ReadsALevelByIdAndFindsLevelsByExample()
        ' ' suma' has a leading space. The inserted row's identity comes back through
        ' SCOPE_IDENTITY in the same batch.
        Dim sales As Integer = CInt(Exec("INSERT INTO t_cfg_nivel (columna, col_descri, tipo, orden, tablero, ocultar, ShowPercentage, estatus) VALUES ('C1', 'Ventas de O''Neil', ' suma', 1, 5701, 1, 0, 'A'); SELECT SCOPE_IDENTITY()"))
        Dim costs As Integer = CInt(Exec("INSERT INTO t_cfg_nivel (columna, col_descri, tipo, orden, tablero, ocultar, ShowPercentage, estatus) VALUES ('C2', 'Costos', 'resta', 2, 5701, 0, 1, 'I'); SELECT SCOPE_IDENTITY()"))

        Dim level As New CLS_CONF_NIVEL(sales)
        ' IdTablero holds the level row's own id, not the board number, which is in Tablero.
        Assert.Equal(sales, level.IdTablero)
        Assert.Equal("Ventas de O'Neil", level.Col_Descri)
        ' Tipo comes back upper-cased with the leading space kept: " SUMA".
        Assert.Equal(" SUMA", level.Tipo)
        Assert.Equal("A", level.Estatus)
        Assert.Equal(5701, level.Tablero)
        Assert.True(level.Ocultar)
        Assert.False(level.ShowPercentage)

        ' Both levels of board 5701, in the order of their ids.
        Assert.Equal({sales, costs}, CLS_CONF_NIVEL.FindBy(New CLS_CONF_NIVEL With {.Tablero = 5701}).Select(Function(l) l.IdTablero).ToArray())
        Assert.Equal(sales, Assert.Single(CLS_CONF_NIVEL.FindBy(New CLS_CONF_NIVEL With {.Tablero = 5701, .Col_Descri = "Ventas de O'Neil"})).IdTablero)
        Assert.Equal(costs, Assert.Single(CLS_CONF_NIVEL.FindBy(New CLS_CONF_NIVEL With {.Columna = "C2", .Estatus = "I"})).IdTablero)
        ' A board with no levels gives Nothing, while a Nothing example throws below.
        Assert.Null(CLS_CONF_NIVEL.FindBy(New CLS_CONF_NIVEL With {.Tablero = 5799}))
        Assert.Throws(Of Exception)(Function() CLS_CONF_NIVEL.FindBy(Nothing))
    End Sub

    <Fact>
    Public Sub TabEst_InsertsReadsUpdatesAndFindsHelpTables_AndBindsABookField()
        Dim tabEst As New CLS_TAB_EST()
        ' Code is text ("81"). The lookup by description below returns it as the number 81.
        Dim clientsId As Integer = tabEst.Insert(New CLS_TabEstInfo With {.Code = "81", .Description = "Clientes de O'Neil", .TableName = "TC_CLIENTES", .Field1 = "CLAVE", .Field2 = "NOMBRE", .Header1 = "Clave", .Header2 = "Nombre", .MultipleBookId = 8101})
        Dim suppliersId As Integer = tabEst.Insert(New CLS_TabEstInfo With {.Code = "82", .Description = "Proveedores", .TableName = "TC_PROVEEDORES", .Field1 = "CLAVE", .MultipleBookId = 8101, .Status = CLS_TabEstInfo.eStatus.Inactivo})

        Dim clients As CLS_TabEstInfo = tabEst.GetTab_Est(clientsId)
        Assert.Equal("Clientes de O'Neil", clients.Description)
        Assert.Equal("NOMBRE", clients.Field2)
        ' The first entry did not set Status and reads Activo. The second was inserted Inactivo.
        Assert.Equal(CLS_TabEstInfo.eStatus.Activo, clients.Status)
        Assert.Equal(CLS_TabEstInfo.eStatus.Inactivo, tabEst.GetTab_Est(suppliersId).Status)
        Assert.Equal(81, tabEst.GetTab_Est_("Clientes de O'Neil"))

        clients.Header2 = "Razón social"
        Assert.Equal(1, tabEst.Update(clients))
        Assert.Equal("Razón social", tabEst.GetTab_Est(clientsId).Header2)
        ' Both entries of book 8101, in the order of their ids.
        Assert.Equal({clientsId, suppliersId}, tabEst.FindBy(New CLS_TabEstInfo With {.MultipleBookId = 8101}).Select(Function(t) t.Id).ToArray())
        ' "tc_proveedores" in lower case matches "TC_PROVEEDORES", so the table name search
        ' ignores case.
        Assert.Equal(suppliersId, Assert.Single(tabEst.FindBy(New CLS_TabEstInfo With {.MultipleBookId = 8101, .TableName = "tc_proveedores"})).Id)

        ' DeleteLogic reports 1. The description lookup then gives 0, so it skips logically
        ' deleted entries.
        Assert.Equal(1, tabEst.DeleteLogic(clientsId))
        Assert.Equal(0, tabEst.GetTab_Est_("Clientes de O'Neil"))
        ' Delete removes the row itself, so reading it by id gives Nothing.
        Assert.Equal(1, tabEst.Delete(suppliersId))
        Assert.Null(tabEst.GetTab_Est(suppliersId))

        ' Creates a help entry bound to the book's header table, using the given field and title,
        ' and returns its id.
        Dim bindingId As Integer = tabEst.GetBindingId("iSpecialEvent_Sist", "BookId", "Libro")
        Dim binding As CLS_TabEstInfo = tabEst.GetTab_Est(bindingId)
        Assert.Equal("iSpecialEvent_Sist_Enc", binding.TableName)
        Assert.Equal("BookId", binding.Field1)
        ' A second call with the same arguments returns the same id instead of creating another
        ' entry.
        Assert.Equal(bindingId, tabEst.GetBindingId("iSpecialEvent_Sist", "BookId", "Libro"))
        ' An empty book name throws.
        Assert.Throws(Of Exception)(Function() tabEst.GetBindingId("", "BookId", "Libro"))
    End Sub

    <Fact>
    Public Sub NotasCampo_InsertsReadsUpdatesFindsAndDeletesFieldNotes()
        ' A note is keyed by book, document, field, section and row. The apostrophe checks
        ' quoting.
        Dim firstId As Integer = New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601, .Num_Doc = 1, .Campo = "IMPORTE", .Tipo_Sec = "E"c, .Renglon = 0, .Nota = "Revisar con O'Neil"}.Insert()
        Dim secondId As Integer = New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601, .Num_Doc = 1, .Campo = "IVA", .Tipo_Sec = "D"c, .Renglon = 2, .Nota = "Tasa"}.Insert()
        Assert.True(firstId > 0)

        Dim first As New CLS_NOTAS_CAMPO(firstId)
        Assert.Equal("Revisar con O'Neil", first.Nota)
        Assert.Equal("E"c, first.Tipo_Sec)
        first.Nota = "Revisado"
        first.Renglon = 1
        ' Update reports one row and stores both the new text and the new row number.
        Assert.Equal(1, first.Update())
        Assert.Equal("Revisado", New CLS_NOTAS_CAMPO(firstId).Nota)

        Assert.Equal({firstId, secondId}, CLS_NOTAS_CAMPO.findBy(New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601}).Select(Function(n) n.Id).ToArray())
        ' Field and section together match only the note on IVA.
        Assert.Equal(secondId, Assert.Single(CLS_NOTAS_CAMPO.findBy(New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601, .Campo = "IVA", .Tipo_Sec = "D"c})).Id)

        Assert.Equal(1, first.Delete())
        Assert.Equal(secondId, Assert.Single(CLS_NOTAS_CAMPO.findBy(New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601})).Id)
        Assert.Equal(1, New CLS_NOTAS_CAMPO(secondId).Delete())
        ' A Nothing example gives Nothing.
        Assert.Null(CLS_NOTAS_CAMPO.findBy(Nothing))
    End Sub

    <Fact>
    Public Sub ConfVariables_InsertsReadsUpdatesFindsAndDeletesVariables()
        Dim variable As New CLS_Conf_Variablesx With {.Variable = "vCliente", .Descripcion = "Cliente de O'Neil", .Tipo_Dato = "C", .TablaDato = "TC_CLIENTES", .Campo = "CLAVE", .Comparativo = "=", .Id_Conf = 6201, .HelpId = 3}
        variable.Insert()
        Call New CLS_Conf_Variablesx With {.Variable = "vFecha", .Descripcion = "Fecha", .Tipo_Dato = "D", .Id_Conf = 6201}.Insert()

        ' Both variables of configuration 6201, in the order they were inserted.
        Dim found As List(Of CLS_Conf_Variablesx) = CLS_Conf_Variablesx.FindBy(New CLS_Conf_Variablesx With {.Id_Conf = 6201})
        Assert.Equal({"vCliente", "vFecha"}, found.Select(Function(v) v.Variable).ToArray())
        Dim client As New CLS_Conf_Variablesx(found(0).Id)
        Assert.Equal("Cliente de O'Neil", client.Descripcion)
        Assert.Equal(3, client.HelpId)

        client.DefValue = "C-01"
        client.Update()
        Assert.Equal("C-01", New CLS_Conf_Variablesx(client.Id).DefValue)
        ' The description is matched with LIKE, so '%' is a wildcard. The apostrophe before it
        ' must be quoted, not end the text.
        Assert.Equal(client.Id, Assert.Single(CLS_Conf_Variablesx.FindBy(New CLS_Conf_Variablesx With {.Id_Conf = 6201, .Descripcion = "Cliente de O'%"})).Id)

        client.Delete()
        Assert.Equal("vFecha", Assert.Single(CLS_Conf_Variablesx.FindBy(New CLS_Conf_Variablesx With {.Id_Conf = 6201})).Variable)
        ' Id 0 makes the constructor throw rather than return an empty variable.
        Assert.Throws(Of Exception)(Function() New CLS_Conf_Variablesx(0))
    End Sub

    <Fact>
    Public Sub Template_FillsItsBooksContentTables_AndKeepsItsKeyAndNumericFieldsInStep()
        Dim templateId As Integer = NewTemplate("tPedidos")
        ' The table names are the template id itself and the id followed by "_tit"; the brackets
        ' let a name start with a digit.
        Exec(String.Format("CREATE TABLE [{0}_tit] (cve_subtit NVARCHAR(50), desc_subtit NVARCHAR(255), idioma NVARCHAR(10), cve_tit NVARCHAR(50), cve_doc NVARCHAR(50), formato_num INT)", templateId))
        Exec(String.Format("CREATE TABLE [{0}] (cve_tit NVARCHAR(50), cve_doc NVARCHAR(50), desc_tit NVARCHAR(255), posicion INT, formato_num INT)", templateId))
        ' Parameters in order: language, cve_doc, cve_tit, description and position. All rows
        ' share the subtitle 'KISEG_SUMARIO'.
        Dim title As String = "INSERT INTO software_licenses.internationalization (language, cve_doc, cve_tit, cve_subtit, description, position) VALUES (@p0, @p1, @p2, 'KISEG_SUMARIO', @p3, @p4)"
        Exec(title, "es", "LTEXT_KI_TOOLS", "ETIQUETAS_BASICAS", "Sumario", 1)
        Exec(title, "en", "LTEXT_KI_TOOLS", "ETIQUETAS_BASICAS", "Summary", 1)
        ' The template's own title, keyed by its id, with the subtitle key built from the id plus
        ' "_kktt3".
        Exec(title, "es", CStr(templateId), templateId & "_kktt3", "Cuadros del pedido", 2)
        ' A title of another template. It must not reach this template's tables.
        Exec(title, "es", "tOtra", "tOtra_kktt3", "Cuadros de otra plantilla", 3)

        Dim template As New CLS_Template(templateId)
        Assert.Equal("tPedidos", template.Desc_Doc)
        ' Fills the template's two content tables from the titles above.
        template.CheckRelatedBookStruct()
        ' The subtitle table gets three rows, "en", "es" and "es": the two general-label rows and
        ' the template's own, all under this template's keys.
        Assert.Equal({"en", "es", "es"}, DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT idioma FROM [{0}_tit] WHERE cve_tit = '{0}_kktt3' AND cve_doc = '{0}' ORDER BY idioma", templateId), [GLOBAL].CONFIG.SystemConnectionString).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' The title table gets only the template's own title, at position 2 with number format 4.
        Assert.Equal("Cuadros del pedido", Exec(String.Format("SELECT desc_tit FROM [{0}] WHERE posicion = 2 AND formato_num = 4", templateId)))
        Assert.Equal(1, CInt(Exec(String.Format("SELECT COUNT(*) FROM [{0}]", templateId))))

        Dim key As New CLS_TemplateFieldInfo With {.FieldType = "Container", .TemplateId = templateId, .SectionType = "E"c, .FieldName = "CLIENTE", .Description = "Cliente", .Coord_X = 5, .Coord_Y = 5, .TabIndex = 1}
        Dim amount As New CLS_Doc_Num03 With {.Tipo_Sec = "E"c, .Nombre = "IMPORTE", .Nom_Col = "IMPORTE", .Dato_Num = "Importe"}
        Dim discount As New CLS_Doc_Num03 With {.Tipo_Sec = "E"c, .Nombre = "DESCUENTO", .Nom_Col = "DESC_PEDIDO", .Dato_Num = "Descuento"}
        Dim fields As New ArrayList From {key, amount, discount, New CLS_Doc_Num03 With {.Tipo_Sec = "E"c, .Dato_Num = "Sin nombre"}}
        ' Key-type fields go to DOC_CVE and numeric fields to DOC_NUM. The last numeric field has
        ' no name or column.
        template.VerifyTemplateFields([GLOBAL].CONFIG.SystemConnectionString, fields)
        key.Description = "Cliente de O'Neil"
        key.Coord_Y = 25
        amount.Dato_Num = "Importe total"
        ' Running it again with changed values updates the stored fields instead of adding new
        ' ones. DOC_CVE still holds one row.
        template.VerifyTemplateFields([GLOBAL].CONFIG.SystemConnectionString, fields)

        Assert.Equal("Cliente de O'Neil", Exec("SELECT Dato_Cve FROM DOC_CVE WHERE Cve_Doc = @p0 AND Tipo_Sec = 'E' AND Nom_Col = 'CLIENTE' AND Coord_Y = 25", templateId))
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM DOC_CVE WHERE Cve_Doc = @p0", templateId)))
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM DOC_NUM WHERE Cve_Doc = @p0 AND Nombre = 'DESCUENTO'", templateId)))
        Assert.Equal("Importe total", Exec("SELECT Dato_Num FROM DOC_NUM WHERE Cve_Doc = @p0 AND Nombre = 'IMPORTE'", templateId))

        ' For the Checka module only fields not yet marked as updated there change: the numeric field was
        ' inserted marked, the key field not.
        key.Description = "Cliente final"
        amount.Dato_Num = "Importe neto"
        ' True runs it for the Checka module. Only the key field's description changes; the
        ' numeric field's stays "Importe total".
        template.VerifyTemplateFields([GLOBAL].CONFIG.SystemConnectionString, fields, True)
        Assert.Equal("Cliente final", Exec("SELECT Dato_Cve FROM DOC_CVE WHERE Cve_Doc = @p0", templateId))
        Assert.Equal("Importe total", Exec("SELECT Dato_Num FROM DOC_NUM WHERE Cve_Doc = @p0 AND Nombre = 'IMPORTE'", templateId))
    End Sub

    <Fact>
    Public Sub Template_FindsTemplatesByExample_AndItsSimpleHelpGivesIdAndName()
        Dim parentId As Integer = NewTemplate("tPadre")
        ' Child templates point to the parent through PlantillaPadre.
        Dim firstChild As Integer = New CLS_CONF_DOC With {.Desc_Doc = "tHija A", .PlantillaPadre = parentId}.Insert()
        Dim secondChild As Integer = New CLS_CONF_DOC With {.Desc_Doc = "tHija B", .PlantillaPadre = parentId}.Insert()

        Assert.Equal({firstChild, secondChild}, CLS_Template.FindBy(New CLS_Template With {.PlantillaPadre = parentId}).Select(Function(t) t.Cve_Doc).OrderBy(Function(i) i).ToArray())
        ' The simple help search narrows the parent's children by description and returns id and
        ' name.
        Dim help As CLS_Template = Assert.Single(CLS_Template.SimpleHelp_FindBy(New CLS_Template With {.PlantillaPadre = parentId, .Desc_Doc = "tHija B"}))
        Assert.Equal(secondChild, help.Cve_Doc)
        Assert.Equal("tHija B", help.Desc_Doc)
        ' A Nothing example throws with this message rather than returning Nothing.
        Assert.Contains("No se proporciono un objeto template", Assert.Throws(Of Exception)(Function() CLS_Template.FindBy(Nothing)).Message)
    End Sub

    <Fact>
    Public Sub Help_ReadsAHelpTablesRowsFromItsBook_AndChecksAValueIsInIt()
        Dim maestra As New CLS_MAESTRA()
        maestra.CreateTabEnc("eClientes_Enc", 4701)
        ' The columns the help reads are added to the created header table.
        Exec("ALTER TABLE eClientes_Enc ADD CLAVE NVARCHAR(20) NULL, NOMBRE NVARCHAR(100) NULL, ID_TAB_EST INT NULL")
        Exec("INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT) VALUES (4701, 'eClientes', 'eClientes_Enc')")
        Dim help As New CLS_HELP()
        ' The help entry is bound to the book's header table, with CLAVE as its first field and
        ' NOMBRE as its second.
        Dim helpId As Integer = help.Insert(New CLS_TabEstInfo With {.Code = "47", .Description = "Clientes", .TableName = "eClientes_Enc", .Field1 = "CLAVE", .Field2 = "NOMBRE", .Header1 = "Clave", .Header2 = "Nombre"})
        For Each client In {Tuple.Create("C-02", "O'Neil"), Tuple.Create("C-01", "Acme")}
            ' The clients are filed in reverse key order so that the help table's sort on CLAVE
            ' can be seen.
            Functions.InsertinBook("eClientes", New List(Of CLS_FieldValues) From {
                New CLS_FieldValues("CLAVE", client.Item1, ModEnums.FieldType.Texto),
                New CLS_FieldValues("NOMBRE", client.Item2, ModEnums.FieldType.Texto),
                New CLS_FieldValues("ID_TAB_EST", helpId, ModEnums.FieldType.Numero)})
        Next
    
        Dim helpInfo As CLS_TabEstInfo = help.GetHelp(helpId)
        Assert.Equal("eClientes_Enc", helpInfo.TableName)
        Dim rows As DataTable = help.GetHelpTable(helpInfo, Nothing)
        ' Rows come back ordered by CLAVE, C-01 before C-02, whatever the order they were written
        ' in.
        Assert.Equal({"C-01", "C-02"}, rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CLAVE"))).ToArray())
        Assert.Equal("O'Neil", rows.Rows(1)("NOMBRE"))
        ' The filter is passed with its leading WHERE, and the doubled quote matches the
        ' apostrophe.
        Assert.Equal("C-02", Assert.Single(help.GetHelpTable(helpInfo, "WHERE NOMBRE = 'O''Neil'").Rows)("CLAVE"))
        Assert.True(help.ChkifExistsinHelp(helpInfo, "C-01"))
        Assert.False(help.ChkifExistsinHelp(helpInfo, "C-09"))
        ' A Nothing help throws.
        Assert.Throws(Of Exception)(Function() help.ChkifExistsinHelp(Nothing, "C-01"))

        ' A master's relations: itself and the helps of its books, not an unrelated one.
        Dim relation = Function(name As String) CInt(Exec("INSERT INTO MINETRA_TAB_EST (NAME) VALUES (@p0); SELECT SCOPE_IDENTITY()", name))
        Dim master As Integer = relation("Maestro"), linked As Integer = relation("Ligado")
        Call relation("Ajeno")
        ' Links the 'Ligado' entry to the master through MINETRA_TAB_BOOKS.
        Exec("INSERT INTO MINETRA_TAB_BOOKS (ID_TAB_EST, ID_TABLA) VALUES (@p0, @p1)", linked, master)
        ' The master's relations hold the master itself and the linked entry, but not the
        ' unrelated one.
        Assert.Equal({master, linked}, help.GetBookRelations(master).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID_TAB_EST"))).OrderBy(Function(i) i).ToArray())
    End Sub
    
    <Fact>
    Public Sub Notas_InsertsUpdatesAndReadsTheNotesOfADocument()
        ' Notes are keyed by the table name and the document number.
        Call New CLS_NOTAS With {.TabName = "eNotas_Enc", .Num_Doc = 1, .Nota = "Entregar a O'Neil"}.Insert()
        Call New CLS_NOTAS With {.TabName = "eNotas_Enc", .Num_Doc = 2, .Nota = "Otra"}.Insert()
    
        Dim note As New CLS_NOTAS("eNotas_Enc", 1)
        Assert.True(note.Id > 0)
        Assert.Equal("Entregar a O'Neil", note.Nota)
        note.Nota = "Entregado"
        note.Update()
        ' The update changes only document 1's note. Document 2 keeps 'Otra'.
        Assert.Equal("Entregado", New CLS_NOTAS("eNotas_Enc", 1).Nota)
        Assert.Equal("Otra", New CLS_NOTAS("eNotas_Enc", 2).Nota)
        ' A document with no note gives Id 0 rather than throwing.
        Assert.Equal(0, New CLS_NOTAS("eNotas_Enc", 3).Id)
    End Sub

End Class

' Virtual books and file imports
''' <summary>eBOOK/DataLayer: virtual books' sources and import settings, Excel files, header-detail imports, capture-field help links.</summary>
<Collection("StandIn")>
Public Class VirtualBookTests

    ''' <summary>
    ''' Holds the shared fixture. Its DataFolder holds the files these tests write.
    ''' </summary>
    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    <Fact>
    Public Sub ConfTransfVirtual_InsertsReadsUpdatesFindsAndDeletesABooksSources()
        ' Sets every field, including the file, server and provider fields, so the read below can
        ' check each one.
        Dim first As New CLS_Conf_TransfVirtual With {.UCve_bloq = 6101, .UServidor = "srv1", .UUsuario = "sa", .UPassword = "pw", .UDatabase = "Origen", .UTableSchema = "dbo", .UTable = "Clientes", .UKeyCol = "CLAVE", .UTabEquiv = "eq1", .UStoredProcedure = "usp_b", .UAvanceAct = 3, .UseFile = 1, .FileName = "C:\datos\o'neil.xls", .WorkSheet = "Hoja1", .Protocolo = "TCP", .Puerto = 1521, .Service_Name = "ORCL", .ProveedorBD = 1}
        Dim firstId As Integer = first.Insert()
        Dim secondId As Integer = New CLS_Conf_TransfVirtual With {.UCve_bloq = 6101, .UServidor = "srv2", .UTable = "Proveedores", .UKeyCol = "RFC", .UStoredProcedure = "usp_a"}.Insert()
        ' Ids grow with each insert.
        Assert.True(firstId > 0 AndAlso secondId > firstId)

        Dim read As New CLS_Conf_TransfVirtual(firstId)
        Assert.Equal({"srv1", "Origen", "dbo", "Clientes", "CLAVE", "eq1", "usp_b", "C:\datos\o'neil.xls", "Hoja1", "TCP", "ORCL"},
                     {read.UServidor, read.UDatabase, read.UTableSchema, read.UTable, read.UKeyCol, read.UTabEquiv, read.UStoredProcedure, read.FileName, read.WorkSheet, read.Protocolo, read.Service_Name})
        ' The numeric fields come back as stored.
        Assert.Equal({6101, 3, 1, 1521, 1}, {read.UCve_bloq, read.UAvanceAct, read.UseFile, read.Puerto, read.ProveedorBD})

        read.UServidor = "srv9"
        read.Puerto = 1522
        ' Update writes the changed server and port of this source only; the second source stays
        ' 'srv2'.
        read.Update()
        Assert.Equal("srv9", New CLS_Conf_TransfVirtual(firstId).UServidor)
        Assert.Equal(1522, New CLS_Conf_TransfVirtual(firstId).Puerto)
        Assert.Equal("srv2", New CLS_Conf_TransfVirtual(secondId).UServidor)

        Dim both = CLS_Conf_TransfVirtual.findBy(New CLS_Conf_TransfVirtual With {.UCve_bloq = 6101})
        ' The second source is returned before the first. That order is part of what the test
        ' checks.
        Assert.Equal({secondId, firstId}, both.Select(Function(c) c.UId).ToArray())
        Assert.Equal(firstId, Assert.Single(CLS_Conf_TransfVirtual.findBy(New CLS_Conf_TransfVirtual With {.UCve_bloq = 6101, .UStoredProcedure = "usp_b", .UTabEquiv = "eq1", .UTableSchema = "dbo"})).UId)
        ' A book with no sources gives Nothing.
        Assert.Null(CLS_Conf_TransfVirtual.findBy(New CLS_Conf_TransfVirtual With {.UCve_bloq = 6199}))

        Exec("UPDATE MINETRA_CONF_TRANSF_VIRTUAL SET UVOLADMIN_PADRE = 6100 WHERE UID = @p0", secondId)
        ' The source whose parent book is 6100 is found from that book's id.
        Assert.Equal(secondId, CLS_Conf_TransfVirtual.getObjectFromBookId(6100).UId)

        ' The procedure catalogue and its link to a book's source.
        Exec("CREATE TABLE MINETRA_CAT_PROCEDIMIENTO (UID int IDENTITY(1,1) PRIMARY KEY, UPROCEDIMIENTO nvarchar(128) NULL)")
        ' The link table ties a source to a procedure and to a book.
        Exec("CREATE TABLE DQ_MINETRA_CONF_PROCEDURE (User_ID_Conf_Virtual int, User_ID_Procedimiento int, UCVE_BLOQ int)")
        Exec("INSERT INTO MINETRA_CAT_PROCEDIMIENTO (UPROCEDIMIENTO) VALUES ('Cierre'), ('Apertura')")
        ' Both links point at the second source. Only the one for 'Cierre' names 6101, the
        ' source's own book.
        Exec("INSERT INTO DQ_MINETRA_CONF_PROCEDURE VALUES (@p0, 1, 6101), (@p0, 2, 6199)", secondId)
        ' Finds the source through the 'Cierre' procedure and returns its row, with server 'srv2'.
        Assert.Equal("srv2", Assert.Single(first.getConf_VirtualFromProcedure("Cierre").Rows)("USERVIDOR"))
        ' 'Apertura' is linked with book 6199, not the source's own book, so nothing is returned.
        Assert.Null(first.getConf_VirtualFromProcedure("Apertura"))

        first.Delete(firstId)
        ' Loading the deleted id returns an object with UId 0 rather than throwing.
        Assert.Equal(0, New CLS_Conf_TransfVirtual(firstId).UId)
        Assert.Equal(secondId, Assert.Single(CLS_Conf_TransfVirtual.findBy(New CLS_Conf_TransfVirtual With {.UCve_bloq = 6101})).UId)
    End Sub

    <Fact>
    Public Sub FileVirtualConf_InsertsReadsUpdatesAndFindsAFilesColumns()
        Dim imported As New Date(2026, 3, 1, 10, 30, 0)
        ' One row per imported column. The first carries the import time and the last file.
        Dim firstId As Integer = New CLS_FileVirtualConf With {.Cve_Bloq = 7101, .Id_Doc = 71, .Hoja_Trabajo = "Hoja1", .Des_Bloq = "Ventas", .Ult_Import = imported, .Ult_Archivo = "ventas.xls", .Inc_Col = "SI", .Nom_Col = "CLIENTE", .Tip_Col = "CHAR", .Key_Col = "SI", .Org_Col = "Cliente"}.Insert()
        Dim secondId As Integer = New CLS_FileVirtualConf With {.Cve_Bloq = 7101, .Id_Doc = 71, .Hoja_Trabajo = "Hoja1", .Des_Bloq = "Ventas", .Inc_Col = "SI", .Nom_Col = "IMPORTE", .Tip_Col = "NUMERIC", .Key_Col = "NO", .Org_Col = "Importe"}.Insert()
        Assert.True(firstId > 0 AndAlso secondId > firstId)

        Dim read As New CLS_FileVirtualConf(firstId)
        Assert.Equal({"Hoja1", "Ventas", "ventas.xls", "SI", "CLIENTE", "CHAR", "SI", "Cliente"}, {read.Hoja_Trabajo, read.Des_Bloq, read.Ult_Archivo, read.Inc_Col, read.Nom_Col, read.Tip_Col, read.Key_Col, read.Org_Col})
        ' The import time is stored and read back to the second.
        Assert.Equal(imported, read.Ult_Import)

        read.Org_Col = "Cliente O'Neil"
        read.Des_Bloq = "Ventas 2026"
        Assert.Equal(1, read.Update())
        Assert.Equal("Cliente O'Neil", New CLS_FileVirtualConf(firstId).Org_Col)
        ' Update of an id that does not exist returns 0.
        Assert.Equal(0, New CLS_FileVirtualConf With {.Id = 99999}.Update())

        Assert.Equal(2, CLS_FileVirtualConf.FindBy(New CLS_FileVirtualConf With {.Cve_Bloq = 7101}).Count)
        ' Type and worksheet together pick the numeric column.
        Assert.Equal(secondId, Assert.Single(CLS_FileVirtualConf.FindBy(New CLS_FileVirtualConf With {.Cve_Bloq = 7101, .Tip_Col = "NUMERIC", .Hoja_Trabajo = "Hoja1"})).Id)
        Assert.Equal(firstId, Assert.Single(CLS_FileVirtualConf.FindBy(New CLS_FileVirtualConf With {.Org_Col = "Cliente O'Neil"})).Id)
        ' A book with no columns gives Nothing, while a Nothing example throws below.
        Assert.Null(CLS_FileVirtualConf.FindBy(New CLS_FileVirtualConf With {.Cve_Bloq = 7199}))
        Assert.Throws(Of Exception)(Function() CLS_FileVirtualConf.FindBy(Nothing))
    End Sub

    <Fact>
    Public Sub FileVirtualCnfData_SavesReadsAndReplacesTheImportSettings()
        ' The five arrays describe the same columns by position. Column 1, NOTA, is excluded with
        ' "N".
        Dim conf As New CLS_FILE_VIRTUAL_CNF_DATA With {.bookCode = 6801, .templateCode = 68, .BookName = "Ventas", .WorkSheetName = "Hoja1", .lastFileImported = "ventas.xls",
            .IncludeColumn = {"Y", "N", "Y"}, .ColumnName = {"CLIENTE", "NOTA", "IMPORTE"}, .OriginalName = {"Cliente", "Nota", "Importe"}, .ColumnType = {"CHAR", "CHAR", "NUMERIC"}, .KeyColumn = {"Y", "N", "N"}}
        conf.saveConf()
        ' Saving twice must replace the first save: three columns are read back, not six.
        conf.saveConf()

        Dim read As New CLS_FILE_VIRTUAL_CNF_DATA(6801)
        Assert.Equal({"Hoja1", "Ventas", "ventas.xls"}, {read.WorkSheetName, read.BookName, read.lastFileImported})
        Assert.Equal(68, read.templateCode)
        Assert.Equal({"CLIENTE", "NOTA", "IMPORTE"}, read.ColumnName)
        Assert.Equal({"Cliente", "Nota", "Importe"}, read.OriginalName)
        Assert.Equal({"CHAR", "CHAR", "NUMERIC"}, read.ColumnType)
        Assert.Equal({"Y", "N", "N"}, read.KeyColumn)
        ' ColumnCode holds the indexes of the included columns: "Y" at 0 and 2.
        Assert.Equal({0, 2}, read.ColumnCode)
        ' The constructor with template and name also loads the three columns.
        Assert.Equal(3, New CLS_FILE_VIRTUAL_CNF_DATA(6801, 68, "Ventas").ColumnName.Length)

        Dim info As DataTable = CLS_FILE_VIRTUAL_CNF_DATA.getConfigInfo(68)
        ' getConfigInfo returns one row per column of the template's settings.
        Assert.Equal(3, info.Rows.Count)
        Assert.Equal("Hoja1", info.Rows(0)("worksheet_name_tx"))

        Dim replacement As New DataTable()
        For Each column In {"WORKSHEET_NAME_TX", "IMPORT_FILE_TX", "INCLUDE_YN", "COLUMN_NAME_TX", "COLUMN_TYPE_TX"}
            replacement.Columns.Add(column)
        Next
        replacement.Rows.Add("Hoja2", "compras.xls", "Y", "PROVEEDOR", "CHAR")
        ' Returns 0 when the template's rows are replaced by the given table's single row.
        Assert.Equal(0, CLS_FILE_VIRTUAL_CNF_DATA.replaceConfigInfo(68, replacement))
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM SYS_DYNAMIC_IMPORT WHERE TEMPLATE_CODE_NU = 68")))
        Assert.Equal("Hoja2|compras.xls|Y|PROVEEDOR|CHAR", Exec("SELECT WORKSHEET_NAME_TX + '|' + IMPORT_FILE_TX + '|' + INCLUDE_YN + '|' + COLUMN_NAME_TX + '|' + COLUMN_TYPE_TX FROM SYS_DYNAMIC_IMPORT WHERE TEMPLATE_CODE_NU = 68"))
        ' A Nothing table returns -1.
        Assert.Equal(-1, CLS_FILE_VIRTUAL_CNF_DATA.replaceConfigInfo(68, Nothing))
    End Sub

    ''' <summary>Writes a one-sheet workbook in the .xlsx format (cells as inline text, numbers as numbers) at path.</summary>
    Friend Shared Sub WriteWorkbook(ByVal path As String, ByVal sheetName As String, ByVal rows As Object()())
        Dim cells As New System.Text.StringBuilder()
        For r As Integer = 0 To rows.Length - 1
            cells.Append("<row r=""" & (r + 1) & """>")
            For c As Integer = 0 To rows(r).Length - 1
                ' The column letter is "A" plus the index, so only up to 26 columns (A to Z) can
                ' be written.
                Dim ref As String = ChrW(AscW("A"c) + c) & (r + 1)
                If TypeOf rows(r)(c) Is String Then
                    ' Text cells are written inline with XML escaping, so no shared-strings part
                    ' is needed.
                    cells.Append("<c r=""" & ref & """ t=""inlineStr""><is><t>" & System.Security.SecurityElement.Escape(CStr(rows(r)(c))) & "</t></is></c>")
                Else
                    ' Invariant culture writes 10.5 with a point whatever the machine's culture.
                    cells.Append("<c r=""" & ref & """><v>" & Convert.ToString(rows(r)(c), Globalization.CultureInfo.InvariantCulture) & "</v></c>")
                End If
            Next
            cells.Append("</row>")
        Next
        ' The smallest package a reader accepts: content types, package relationships, the
        ' workbook, its relationships and one sheet. The sheet name goes in without escaping.
        Dim parts As New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
            {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""" & sheetName & """ sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
            {"xl/worksheets/sheet1.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" & cells.ToString() & "</sheetData></worksheet>"}}
        ' FileMode.Create overwrites an existing file, which the import test relies on when it
        ' writes the same path twice.
        Using file As New IO.FileStream(path, IO.FileMode.Create), zip As New IO.Compression.ZipArchive(file, IO.Compression.ZipArchiveMode.Create)
            For Each part In parts
                Using writer As New IO.StreamWriter(zip.CreateEntry(part.Key).Open())
                    writer.Write(part.Value)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ExcelSupportData_TellsWorkbooksFromOtherFiles()
        Dim folder As String = IO.Path.Combine(Fixture.DataFolder, "excel")
        IO.Directory.CreateDirectory(folder)
        ' A workbook in .xlsx format under an .xls name.
        Dim workbook As String = IO.Path.Combine(folder, "ventas.xls")
        WriteWorkbook(workbook, "Hoja1", {New Object() {"CLAVE", "IMPORTE"}, New Object() {"C-01", 10.5}})
        IO.File.Copy(workbook, IO.Path.Combine(folder, "ventas.xlsx"))
        Dim text As String = IO.Path.Combine(folder, "notas.xls")
        ' Plain text under an .xls name.
        IO.File.WriteAllText(text, "esto no es un libro")

        ' The workbook with an .xls name counts as valid.
        Assert.True(CLS_EXCEL_SUPPORT_DATA.isValidExcelOrDbfFile(workbook))
        ' The text file with an .xls name does not, so more than the extension is checked.
        Assert.False(CLS_EXCEL_SUPPORT_DATA.isValidExcelOrDbfFile(text))
        ' The same workbook under an .xlsx name is not valid, so the extension must be .xls.
        Assert.False(CLS_EXCEL_SUPPORT_DATA.isValidExcelOrDbfFile(IO.Path.Combine(folder, "ventas.xlsx")))
        ' A missing .xls file is not valid.
        Assert.False(CLS_EXCEL_SUPPORT_DATA.isValidExcelOrDbfFile(IO.Path.Combine(folder, "falta.xls")))
        ' A DBF file that does not exist is still accepted, and the extension matches in upper
        ' case.
        Assert.True(CLS_EXCEL_SUPPORT_DATA.isValidExcelOrDbfFile(IO.Path.Combine(folder, "clientes.DBF")))

        Dim length As Long = -1
        ' Spaces around the path are ignored. The file's length is returned through the ByRef
        ' argument.
        Assert.True(CLS_EXCEL_SUPPORT_DATA.ValidaArchivoExista(" " & text & " ", length))
        Assert.Equal(New IO.FileInfo(text).Length, length)
        Assert.False(CLS_EXCEL_SUPPORT_DATA.ValidaArchivoExista(IO.Path.Combine(folder, "falta.xls"), length))
        ' A missing file returns False and resets the length to 0.
        Assert.Equal(0L, length)
        ' An empty path returns True.
        Assert.True(CLS_EXCEL_SUPPORT_DATA.ValidaArchivoExista("", length))

        ' Each single quote is doubled for use inside an SQL literal.
        Assert.Equal("O''Neil''s", CLS_EXCEL_SUPPORT_DATA.sqlEscape("O'Neil's"))
    End Sub

    <Fact>
    Public Sub HeaderDetailImport_KeepsItsSetupAndCopiesABookIntoAHeaderAndItsDetail()
        ' Builds one field mapping of the given kind, source field and target field.
        Dim mapping = Function(kind As String, source As String, target As String) New CLS_HeaderDetailImportFieldConfiguration With {.ConfigType = kind, .SourceField = source, .TargetField = target}
        Dim setup As New CLS_HEADERDETAIL_IMPORT With {.HeaderBook = 7201, .DetailBook = 7202, .ImportBook = 7203,
            .FieldConfig = New List(Of CLS_HeaderDetailImportFieldConfiguration) From {mapping("FromSource", "CLAVE", "CLAVE"), mapping("AtSource", "IMPORTE", "IMPORTE")}}
        ' Insert returns the new setup's id. Storing it on the setup lets the later steps use it.
        setup.Id = setup.Insert()
        Dim other As Integer = New CLS_HEADERDETAIL_IMPORT With {.HeaderBook = 7291, .DetailBook = 7292, .ImportBook = 7293, .FieldConfig = New List(Of CLS_HeaderDetailImportFieldConfiguration) From {mapping("FromSource", "A", "B")}}.Insert()
        Assert.True(setup.Id > 0 AndAlso other > setup.Id)

        Dim read As New CLS_HEADERDETAIL_IMPORT(setup.Id)
        Assert.Equal({7201, 7202, 7203}, {read.HeaderBook, read.DetailBook, read.ImportBook})
        ' The mappings come back in the order they were stored.
        Assert.Equal({"FromSource|CLAVE|CLAVE", "AtSource|IMPORTE|IMPORTE"}, read.FieldConfig.Select(Function(f) f.ConfigType & "|" & f.SourceField & "|" & f.TargetField).ToArray())
        Assert.Equal(1, New CLS_HEADERDETAIL_IMPORT(other).FieldConfig.Count)

        read.FieldConfig.Add(mapping("FromSource", "NOMBRE", "NOMBRE"))
        read.FieldConfig.Add(mapping("JoinSource", "CLAVE", "CLAVE"))
        ' Update stores the two added mappings, giving four.
        read.Update()
        Assert.Equal(4, New CLS_HEADERDETAIL_IMPORT(setup.Id).FieldConfig.Count)
        Assert.Equal(setup.Id, Assert.Single(CLS_HEADERDETAIL_IMPORT.FindBy(New CLS_HEADERDETAIL_IMPORT With {.HeaderBook = 7201, .ImportBook = 7203})).Id)

        ' The books: the header rows to import, the detail rows to import, and the book they go into.
        Exec("CREATE TABLE hdi_Origen (Actualizb_BorradoId int NULL, CLAVE nvarchar(10), NOMBRE nvarchar(50))")
        ' A deleted detail row (Actualizb_BorradoId 1) must not be imported.
        Exec("CREATE TABLE hdi_OrigenDet (Actualizb_BorradoId int NULL, CLAVE nvarchar(10), IMPORTE decimal(10,2))")
        ' The header target has an identity Id. Detail rows point to it through
        ' Actualizb_RegistroId.
        Exec("CREATE TABLE hdi_Destino (Id int IDENTITY(1,1) PRIMARY KEY, Actualizb_ImportacionId int NULL, Actualizb_Usuario nvarchar(50) NULL, Actualizb_BorradoId int NULL, CLAVE nvarchar(10), NOMBRE nvarchar(50))")
        Exec("CREATE TABLE hdi_DestinoDet (Actualizb_RegistroId int, Actualizb_ImportacionId int, Actualizb_UsuarioOrigen nvarchar(50), Actualizb_Usuario nvarchar(50), IMPORTE decimal(10,2))")
        Exec("CREATE TABLE hdi_Solo (Id int IDENTITY(1,1) PRIMARY KEY, Actualizb_ImportacionId int NULL, Actualizb_Usuario nvarchar(50) NULL, Actualizb_BorradoId int NULL, CLAVE nvarchar(10))")
        ' Registers the four tables. Only the import book has a detail table.
        Exec("INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET) VALUES (7201, 'hdiOrigen', 'hdi_Origen', NULL), (7202, 'hdiOrigenDet', 'hdi_OrigenDet', NULL), (7203, 'hdiDestino', 'hdi_Destino', 'hdi_DestinoDet'), (7204, 'hdiSolo', 'hdi_Solo', NULL)")
        ' The import book starts marked deleted in Libro. The import clears that mark.
        Exec("INSERT INTO Libro (Libro1Id, Nombre, Actualizb_BorradoId) VALUES (7203, 'hdiDestino', 1)")
        ' Row C-03 is marked deleted and must not be imported.
        Exec("INSERT INTO hdi_Origen (Actualizb_BorradoId, CLAVE, NOMBRE) VALUES (NULL, 'C-01', 'Acme'), (NULL, 'C-02', 'O''Neil'), (1, 'C-03', 'Borrado')")
        Exec("INSERT INTO hdi_OrigenDet (Actualizb_BorradoId, CLAVE, IMPORTE) VALUES (NULL, 'C-01', 10), (NULL, 'C-02', 20), (NULL, 'C-02', 5), (1, 'C-01', 99)")
        Dim signedIn = [GLOBAL].gUsuario
        [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "ana", .Iniciales = "AN"}
        Try
            Dim import As New CLS_HEADERDETAIL_IMPORT(setup.Id)
            import.UpdateBook(False)
            ' After both calls each source header appears once in the target.
            import.UpdateBook(True)
            ' A setup with no join field copies the header rows alone.
            Call New CLS_HEADERDETAIL_IMPORT With {.HeaderBook = 7201, .DetailBook = 7202, .ImportBook = 7204, .FieldConfig = New List(Of CLS_HeaderDetailImportFieldConfiguration) From {mapping("FromSource", "CLAVE", "CLAVE")}}.UpdateBook(False)
        Finally
            [GLOBAL].gUsuario = signedIn
        End Try
        Dim headers As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT Id, CLAVE, NOMBRE, Actualizb_Usuario, Actualizb_ImportacionId FROM hdi_Destino ORDER BY CLAVE", [GLOBAL].CONFIG.SystemConnectionString)
        ' Each header is stamped with the signed-in login and the import book id as import id.
        Assert.Equal({"C-01 Acme ana 7203", "C-02 O'Neil ana 7203"}, headers.Rows.Cast(Of DataRow).Select(Function(r) r("CLAVE") & " " & r("NOMBRE") & " " & r("Actualizb_Usuario") & " " & r("Actualizb_ImportacionId")).ToArray())
        Dim details As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT h.CLAVE, d.IMPORTE, d.Actualizb_UsuarioOrigen, d.Actualizb_ImportacionId FROM hdi_DestinoDet d JOIN hdi_Destino h ON h.Id = d.Actualizb_RegistroId ORDER BY d.IMPORTE", [GLOBAL].CONFIG.SystemConnectionString)
        ' Details are matched to headers by CLAVE. C-02 gets 5 and 20, C-01 gets 10, and the
        ' deleted 99 is left out.
        Assert.Equal({"C-02 5.00 ana 7203", "C-01 10.00 ana 7203", "C-02 20.00 ana 7203"}, details.Rows.Cast(Of DataRow).Select(Function(r) r("CLAVE") & " " & CDec(r("IMPORTE")).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " " & r("Actualizb_UsuarioOrigen") & " " & r("Actualizb_ImportacionId")).ToArray())
        ' After the import the import book's deleted mark is NULL.
        Assert.True(IsDBNull(Exec("SELECT Actualizb_BorradoId FROM Libro WHERE Libro1Id = 7203")))
        ' The setup without a join field filled hdi_Solo with headers only.
        Assert.Equal({"C-01", "C-02"}, DataAccess.SqlHelper.ExecuteDatatable("SELECT CLAVE FROM hdi_Solo ORDER BY CLAVE", [GLOBAL].CONFIG.SystemConnectionString).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CLAVE"))).ToArray())

        read.DeleteLogic()
        ' After DeleteLogic the setup is no longer found, while the other setup remains.
        Assert.Null(CLS_HEADERDETAIL_IMPORT.FindBy(New CLS_HEADERDETAIL_IMPORT With {.HeaderBook = 7201}))
        Assert.Equal(other, Assert.Single(CLS_HEADERDETAIL_IMPORT.FindBy(New CLS_HEADERDETAIL_IMPORT With {.ImportBook = 7293})).Id)
        ' An empty setup throws.
        Assert.Throws(Of Exception)(Function() New CLS_HEADERDETAIL_IMPORT().UpdateBook(False))
    End Sub

    <Fact>
    Public Sub IdRelacional_LinksADocumentsCaptureFieldsToTheirHelpRows()
        DataAccess.SqlHelper.ExecuteNonQuery(LORVAVEX.MINETRA.CoreFoundation.CHK_NET.DataLayer.ModGlobal.SPSaveRelationalCreateScript, [GLOBAL].CONFIG.SystemConnectionString)
        ' Both procedure scripts are run first, because saving and updating the links uses them.
        DataAccess.SqlHelper.ExecuteNonQuery(LORVAVEX.MINETRA.CoreFoundation.CHK_NET.DataLayer.ModGlobal.SPUpdateRelationalCreateScript, [GLOBAL].CONFIG.SystemConnectionString)
        Dim maestra As New CLS_MAESTRA()
        ' The help book and its rows.
        maestra.CreateTabEnc("ayClientes_Enc", 7301)
        ' Adds the key column the help reads.
        Exec("ALTER TABLE ayClientes_Enc ADD CLAVE NVARCHAR(20) NULL")
        Exec("INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT) VALUES (7301, 'ayClientes', 'ayClientes_Enc')")
        For Each key In {"C-01", "C-02"}
            Functions.InsertinBook("ayClientes", New List(Of CLS_FieldValues) From {New CLS_FieldValues("CLAVE", key, ModEnums.FieldType.Texto)})
        Next
        Dim helpId As Integer = New CLS_HELP().Insert(New CLS_TabEstInfo With {.Code = "73", .Description = "Clientes", .TableName = "ayClientes_Enc", .Field1 = "CLAVE", .Header1 = "Clave"})
        ' The capture book: its template binds CLIENTE and ENTREGA to the help.
        Dim bookId As Integer = CInt(Exec("INSERT INTO CONF_BLOQ (Name, TemplateId, HeaderTableName) VALUES ('ayPedidos', 7300, 'ayPedidos_Enc'); SELECT SCOPE_IDENTITY()"))
        ' The capture book's id comes from the catalogue insert, and its header table is created
        ' under that id.
        maestra.CreateTabEnc("ayPedidos_Enc", bookId)
        Exec("ALTER TABLE ayPedidos_Enc ADD CLIENTE NVARCHAR(20) NULL, ENTREGA NVARCHAR(20) NULL")
        Exec("INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT) VALUES (@p0, 'ayPedidos', 'ayPedidos_Enc')", bookId)
        ' The template binds CLIENTE through DOC_GRL and ENTREGA through DOC_NUM, both to the same
        ' help.
        Exec("INSERT INTO DOC_GRL (Cve_Doc, Tipo_Sec, Nom_Col, Tab_Bng) VALUES (7300, 'E', 'CLIENTE', @p0)", helpId)
        Exec("INSERT INTO DOC_NUM (Cve_Doc, Tipo_Sec, Nom_Col, Tab_Bng) VALUES (7300, 'E', 'ENTREGA', @p0)", helpId)
        ' C-99 is not in the help, so ENTREGA gets no link at first.
        Dim numDoc As Integer = Functions.InsertinBook("ayPedidos", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("CLIENTE", "C-02", ModEnums.FieldType.Texto), New CLS_FieldValues("ENTREGA", "C-99", ModEnums.FieldType.Texto)})
        Dim row As Integer = CInt(Exec("SELECT CVE_ENC FROM ayPedidos_Enc WHERE NUM_DOC = @p0", numDoc))
        Dim client = Function(key As String) CInt(Exec("SELECT CVE_ENC FROM ayClientes_Enc WHERE CLAVE = @p0", key))

        ' Saves one link, for CLIENTE, because only its value is found in the help.
        CLS_IDRELACIONAL.GUARDAR_(bookId, numDoc)
        Dim link As CLS_IDRELACIONAL = Assert.Single(CLS_IDRELACIONAL.FindBy(New CLS_IDRELACIONAL With {.Cve_Bloq = bookId}))
        Assert.Equal({"CLIENTE", "ayClientes_Enc", "CLAVE", "ayPedidos_Enc", "E"}, {link.Campo, link.Tab_Ayuda, link.Campo_Ayuda, link.Tab_Bloq, link.TipoSec})
        ' The link holds the help row's key, the document number and the header row's key.
        Assert.Equal({client("C-02"), numDoc, row}, {link.Enc_DetAyuda, link.Num_Doc, link.Enc_Det})

        Exec("UPDATE ayPedidos_Enc SET ENTREGA = 'C-01' WHERE CVE_ENC = @p0", row)
        ' After ENTREGA changes to C-01, the update adds its link, giving two.
        CLS_IDRELACIONAL.ACTUALIZAR_(bookId, numDoc, row)
        Assert.Equal(2, CLS_IDRELACIONAL.FindBy(New CLS_IDRELACIONAL With {.Cve_Bloq = bookId}).Count)
        ' The search is narrowed again by Campo, so only the ENTREGA link is compared.
        Dim delivery As CLS_IDRELACIONAL = Assert.Single(CLS_IDRELACIONAL.FindBy(New CLS_IDRELACIONAL With {.Campo = "ENTREGA", .Tab_Ayuda = "ayClientes_Enc"}).Where(Function(l) l.Campo = "ENTREGA"))
        Assert.Equal(client("C-01"), delivery.Enc_DetAyuda)
        Assert.Equal(client("C-02"), Assert.Single(CLS_IDRELACIONAL.FindBy(New CLS_IDRELACIONAL With {.Campo = "CLIENTE"})).Enc_DetAyuda)
        Assert.Equal(delivery.Id, New CLS_IDRELACIONAL(delivery.Id).Id)
        ' An empty example gives Nothing, and a Nothing example throws.
        Assert.Null(CLS_IDRELACIONAL.FindBy(New CLS_IDRELACIONAL()))
        Assert.Throws(Of Exception)(Function() CLS_IDRELACIONAL.FindBy(Nothing))
    End Sub

    <Fact>
    Public Sub BookVirtual_ImportsAnExcelFileIntoTheBook_AndRunsItsProcedure()
        ' A virtual book row in CONF_BLOQ with its template and header table.
        Dim bookId As Integer = CInt(Exec("INSERT INTO CONF_BLOQ (Name, TemplateId, HeaderTableName, IsVirtualBook, Status) VALUES ('vtVentas', 5400, 'vtVentas_Enc', 1, 'ENABLED'); SELECT SCOPE_IDENTITY()"))
        ' ihcodo is the key that must survive a re-import. ihstpr and USUARIO are filled by the
        ' import.
        Exec("CREATE TABLE vtVentas_Enc (ihcodo int IDENTITY(1,1) PRIMARY KEY, ihstpr int NULL, CVE_BLOQ int NULL, USUARIO nvarchar(20) NULL, CLIENTE nvarchar(20) NULL, NOMBRE nvarchar(50) NULL, IMPORTE decimal(12,2) NULL)")
        Dim file As String = IO.Path.Combine(Fixture.DataFolder, "vtventas.xls")
        ' The source reads the file's 'Ventas' sheet and keys rows by CLIENTE.
        Call New CLS_Conf_TransfVirtual With {.UCve_bloq = bookId, .UKeyCol = "CLIENTE", .UseFile = 1, .FileName = file, .WorkSheet = "Ventas"}.Insert()
        Call New CLS_FILE_VIRTUAL_CNF_DATA With {.bookCode = bookId, .templateCode = 5400, .BookName = "vtVentas", .WorkSheetName = "Ventas", .lastFileImported = file,
            .IncludeColumn = {"Y", "Y", "Y"}, .ColumnName = {"CLIENTE", "NOMBRE", "IMPORTE"}, .OriginalName = {"Cliente", "Nombre", "Importe"}, .ColumnType = {"CHAR", "CHAR", "NUMERIC"}, .KeyColumn = {"Y", "N", "N"}}.saveConf()
        ' Loads the book's sources, used below as KeyCols.
        Dim book As New CLS_BookVirtual(bookId)
        Dim rows = Function() DataAccess.SqlHelper.ExecuteDatatable("SELECT ihcodo, CLIENTE, NOMBRE, IMPORTE, USUARIO, ihstpr FROM vtVentas_Enc ORDER BY CLIENTE", [GLOBAL].CONFIG.SystemConnectionString).Rows.Cast(Of DataRow).Select(Function(r) r("CLIENTE") & " " & r("NOMBRE") & " " & CDec(r("IMPORTE")).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " " & r("USUARIO") & " " & r("ihstpr")).ToArray()
        Dim signedIn = [GLOBAL].gUsuario
        [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "ana", .Iniciales = "AN"}
        Try
            VirtualBookTests.WriteWorkbook(file, "Ventas", {New Object() {"Cliente", "Nombre", "Importe"}, New Object() {"C-01", "Acme", 10.5}, New Object() {"C-02", "O'Neil", 20}, New Object() {"C-03", "Beta", 30}})
            ' Returns 0 and imports the three rows, stamped with the signed-in initials and ihstpr
            ' 0.
            Assert.Equal(0, CLS_BookVirtual.UpdateFileVirtualBook(bookId, 1, book.KeyCols, New CLS_FILE_VIRTUAL_CNF_DATA(bookId)))
            Assert.Equal({"C-01 Acme 10.50 AN 0", "C-02 O'Neil 20.00 AN 0", "C-03 Beta 30.00 AN 0"}, rows())
            ' C-02's key is kept to check that the next import updates the row in place.
            Dim firstKey As Object = Exec("SELECT ihcodo FROM vtVentas_Enc WHERE CLIENTE = 'C-02'")

            VirtualBookTests.WriteWorkbook(file, "Ventas", {New Object() {"Cliente", "Nombre", "Importe"}, New Object() {"C-01", "Acme", 10.5}, New Object() {"C-02", "O'Neil", 25}, New Object() {"C-03", "Beta", 30}})
            Assert.Equal(0, CLS_BookVirtual.UpdateFileVirtualBook(bookId, 1, book.KeyCols, New CLS_FILE_VIRTUAL_CNF_DATA(bookId)))
            Assert.Equal({"C-01 Acme 10.50 AN 0", "C-02 O'Neil 25.00 AN 0", "C-03 Beta 30.00 AN 0"}, rows())
            ' C-02's amount changes from 20 to 25 but its key stays, so rows are matched by
            ' CLIENTE, not reinserted.
            Assert.Equal(firstKey, Exec("SELECT ihcodo FROM vtVentas_Enc WHERE CLIENTE = 'C-02'"))

            book.KeyCols(0).WorkSheet = "Compras"
            ' A sheet name not in the file makes the import return -1.
            Assert.Equal(-1, CLS_BookVirtual.UpdateFileVirtualBook(bookId, 1, book.KeyCols, New CLS_FILE_VIRTUAL_CNF_DATA(bookId)))
        Finally
            [GLOBAL].gUsuario = signedIn
        End Try

        Exec("CREATE TABLE vtCorridas (bloq int, periodo int)")
        ' The procedure records the book and period it is called with.
        Exec("CREATE PROCEDURE usp_vtVentas @bloq int, @cperiodo int AS INSERT INTO vtCorridas (bloq, periodo) VALUES (@bloq, @cperiodo)")
        ' Returns 0 after calling the named procedure with the book id and the period.
        Assert.Equal(0, CLS_BookVirtual.UpdateBookVirtual(bookId, 202603, "usp_vtVentas"))
        Assert.Equal(202603, Exec("SELECT periodo FROM vtCorridas WHERE bloq = @p0", bookId))
    End Sub

    <Fact>
    Public Sub BookVirtual_CreatesAVirtualBookInOneTransaction()
        Dim baseId As Integer = CInt(Exec("INSERT INTO CONF_BLOQ (Name, TemplateId, HeaderTableName, IsVirtualBook, Status) VALUES ('vtBase', 5300, 'vtBase_Enc', 1, 'ENABLED'); SELECT SCOPE_IDENTITY()"))
        Call New CLS_Conf_TransfVirtual With {.UCve_bloq = baseId, .UKeyCol = "CLAVE", .UseFile = 1, .FileName = "clientes.xls", .WorkSheet = "Clientes"}.Insert()
        Dim book As New CLS_BookVirtual(baseId)
        ' The loaded base book is renamed so the creation below makes a new book.
        book.Book.Name = "vtClientes"
        book.Book.HeaderTableName = "vtClientes_Enc"
        ' Four columns: NOTA is excluded, and "char" is written in lower case.
        book.FieldConfigurations = New List(Of CLS_FileVirtualConf) From {
            New CLS_FileVirtualConf With {.Hoja_Trabajo = "Clientes", .Inc_Col = "SI", .Nom_Col = "Clave", .Org_Col = "CLAVE", .Tip_Col = "CHAR", .Key_Col = "SI"},
            New CLS_FileVirtualConf With {.Hoja_Trabajo = "Clientes", .Inc_Col = "SI", .Nom_Col = "Nombre", .Org_Col = "NOMBRE", .Tip_Col = "char"},
            New CLS_FileVirtualConf With {.Hoja_Trabajo = "Clientes", .Inc_Col = "SI", .Nom_Col = "Saldo", .Org_Col = "SALDO", .Tip_Col = "NUMERIC"},
            New CLS_FileVirtualConf With {.Hoja_Trabajo = "Clientes", .Inc_Col = "NO", .Nom_Col = "Nota", .Org_Col = "NOTA", .Tip_Col = "CHAR"}}

        ' Creates the book, its template, its source, its column settings and its header table,
        ' and returns the template id.
        Dim templateId As Integer = book.CreateVirtualBook()
        Assert.True(templateId > 0)
        Dim bookId As Integer = CInt(Exec("SELECT ID_BLOQ FROM CONF_BLOQ WHERE Name = 'vtClientes'"))
        ' The new book is a virtual book bound to the new template.
        Assert.Equal(templateId, Exec("SELECT TemplateId FROM CONF_BLOQ WHERE ID_BLOQ = @p0 AND IsVirtualBook = 1", bookId))
        Assert.Equal("vtClientes", Exec("SELECT DESC_DOC FROM CONF_DOC WHERE CVE_DOC = @p0", templateId))
        Assert.Equal("CLAVE", Assert.Single(CLS_Conf_TransfVirtual.findBy(New CLS_Conf_TransfVirtual With {.UCve_bloq = bookId})).UKeyCol)
        ' All four column settings are copied, the excluded one too.
        Assert.Equal({"CLAVE", "NOMBRE", "SALDO", "NOTA"}, CLS_FileVirtualConf.FindBy(New CLS_FileVirtualConf With {.Cve_Bloq = bookId, .Id_Doc = templateId}).Select(Function(c) c.Org_Col).ToArray())
        Dim fields As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT Nom_Col, Dato_Cve, Tipo_Sec FROM DOC_CVE WHERE Cve_Doc = " & templateId & " ORDER BY Idx_Tab", [GLOBAL].CONFIG.SystemConnectionString)
        ' Text columns become key-type fields in section E, named by Org_Col and described by
        ' Nom_Col. The lower-case "char" counts as text.
        Assert.Equal({"CLAVE Clave E", "NOMBRE Nombre E"}, fields.Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1) & " " & r(2)).ToArray())
        ' The numeric column goes to DOC_NUM. The excluded column appears in neither.
        Assert.Equal("Saldo", Exec("SELECT Dato_Num FROM DOC_NUM WHERE Cve_Doc = @p0 AND Nom_Col = 'SALDO' AND Tipo_Sec = 'E'", templateId))
        Assert.Equal("vtClientes_Enc", Functions.GetHeaderTableName(bookId))
        ' The header table exists with the system columns and the included columns.
        Exec("INSERT INTO vtClientes_Enc (ihstpr, CVE_BLOQ, USUARIO, CLAVE, NOMBRE) VALUES (0, @p0, 'AN', 'C-01', 'Acme')", bookId)

        ' Its header table exists now, so a second creation fails and leaves nothing behind.
        Assert.Throws(Of Exception)(Function() book.CreateVirtualBook())
        ' The failed second creation left a single catalogue row, so it ran in one transaction and
        ' was undone.
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM CONF_BLOQ WHERE Name = 'vtClientes'")))
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM CONF_DOC WHERE DESC_DOC = 'vtClientes'")))
        ' Id 0 throws.
        Assert.Throws(Of Exception)(Function() New CLS_BookVirtual(0))

        Exec("INSERT INTO PROCNASA.sic_conf_tab (tnombre, tnom_tab) VALUES ('Clientes', 'vtClientes_Enc')")
        Exec("INSERT INTO PROCNASA.sic_conf_tab (tnombre, tnom_tab) VALUES ('Base', 'vtBase_Enc')")
        ' The help lists the configured tables in the order they were inserted.
        Assert.Equal({"Clientes vtClientes_Enc", "Base vtBase_Enc"}, book.GetSimpleHelpTable().Rows.Cast(Of DataRow).Select(Function(r) r("tnombre") & " " & r("tnom_tab")).ToArray())
    End Sub

End Class
