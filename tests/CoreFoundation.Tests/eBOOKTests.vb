Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports CLS_FieldValues = LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>eBOOK/DataLayer: the book catalogue (CLS_Conf_Bloq), the book tables (CLS_MAESTRA) and the book engine (Functions).</summary>
<Collection("StandIn")>
Public Class eBOOKTests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    Private ReadOnly Property SystemDb As String
        Get
            Return [GLOBAL].CONFIG.SystemConnectionString
        End Get
    End Property

    ''' <summary>Runs one statement on the System database with @p0, @p1... bound to the values.</summary>
    Private Function Exec(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using connection As New SqlConnection(SystemDb), command As New SqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Registers a book in p_Bloques, as a configured system has it.</summary>
    Private Sub Register(ByVal bookId As Integer, ByVal bookName As String, ByVal headerTable As String, ByVal detailTable As String)
        Exec("INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET) VALUES (@p0, @p1, @p2, @p3)", bookId, bookName, headerTable, detailTable)
    End Sub

    ' J59
    <Fact>
    Public Sub ConfBloq_RegistersReadsUpdatesAndSearchesABook()
        Dim confBloq As New CLS_Conf_Bloq()
        Dim id As Integer = confBloq.Insert(New CLS_BookInfo With {.Name = "eO'Higgins", .Description = "Libro de O'Higgins", .TemplateId = 7, .HeaderTableName = "TC_PA_BLOQ_OH"})

        Dim byId As CLS_BookInfo = confBloq.GetBook(id)
        Assert.Equal("eO'Higgins", byId.Name)
        Assert.Equal("Libro de O'Higgins", byId.Description)
        Assert.Equal(7, byId.TemplateId)
        Assert.Equal(CLS_BookInfo.eStatus.Enabled, byId.Status)
        Assert.Equal("TC_PA_BLOQ_OH", byId.HeaderTableName)
        Assert.True(Math.Abs((Now - byId.CreateDate).TotalHours) < 24)
        Assert.Equal(id, confBloq.GetBook("EO'HIGGINS").Id)
        Assert.Equal(id, confBloq.GetBookId("eO'Higgins"))
        Assert.Equal(id + 1, confBloq.GetNextAvailableBookId())

        byId.Description = "Cambiado"
        byId.Position = 3
        confBloq.Update(byId)
        Assert.Equal("Cambiado", confBloq.GetBook(id).Description)

        Dim found As List(Of CLS_BookInfo) = confBloq.FindBy(New CLS_BookInfo With {.Name = "eO'Higgins", .Position = 3})
        Assert.Equal(id, Assert.Single(found).Id)
    End Sub

    <Fact>
    Public Sub ConfBloq_DeleteLogic_UnlinksTheBookFromItsAccountsConceptsLayoutsEventsAndHeaderRows()
        Dim confBloq As New CLS_Conf_Bloq()
        Dim id As Integer = confBloq.Insert(New CLS_BookInfo With {.Name = "eDeleteLogic", .HeaderTableName = "TC_PA_BLOQ_DL"})
        Exec("CREATE TABLE TC_PA_BLOQ_DL (ID_DOC INT, ID_BLOQ INT)")
        Register(id, "eDeleteLogic", "TC_PA_BLOQ_DL", Nothing)
        Exec("INSERT INTO TC_PA_BLOQ_DL (ID_DOC, ID_BLOQ) VALUES (1, @p0)", id)
        Exec("INSERT INTO CONF_CUENTAS (ID_BLOQ, ORDEN, humano) VALUES (@p0, 4, 'DL')", id)
        Exec("INSERT INTO CONF_BLOQ_CONCEPTOS (BOOKID) VALUES (@p0)", id)
        Exec("INSERT INTO LAYOUT_BLOQ (ID_BLOQ) VALUES (@p0)", id)
        Exec("INSERT INTO SYSTEM_EVENTS (ACTIVE, ENTITY_REFERENCE) VALUES (1, @p0)", id)

        confBloq.DeleteLogic(id)

        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM TC_PA_BLOQ_DL WHERE ID_BLOQ IS NOT NULL")))
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM CONF_CUENTAS WHERE humano = 'DL' AND ID_BLOQ IS NULL AND ORDEN = 0")))
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM CONF_BLOQ_CONCEPTOS WHERE BOOKID = @p0", id)))
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM LAYOUT_BLOQ WHERE ID_BLOQ = @p0", id)))
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM SYSTEM_EVENTS WHERE ENTITY_REFERENCE = @p0 AND ACTIVE = 1", id)))
        Assert.NotNull(confBloq.GetBook(id))
    End Sub

    <Fact>
    Public Sub ConfBloq_SimpleHelpFindBy_FiltersByTheBooksOwnIdAndName()
        Dim confBloq As New CLS_Conf_Bloq()
        Dim id As Integer = confBloq.Insert(New CLS_BookInfo With {.Name = "eSimpleHelp", .TemplateId = 2})
        Exec("INSERT INTO CONF_CUENTAS (ID_BLOQ, ORDEN) VALUES (@p0, 1)", id)

        Dim found As List(Of CLS_BookInfo) = confBloq.SimpleHelp_FindBy(New CLS_BookInfo With {.Id = id, .Name = "eSimpleHelp"})

        Dim book As CLS_BookInfo = Assert.Single(found)
        Assert.Equal(id, book.Id)
        Assert.Equal(2, book.TemplateId)
    End Sub

    <Fact>
    Public Sub ConfBloq_GetBookByName_SkipsADisabledBook_AndGetBookIdOfAnUnknownNameIsZero()
        Dim confBloq As New CLS_Conf_Bloq()
        Dim id As Integer = confBloq.Insert(New CLS_BookInfo With {.Name = "eDisabled", .Status = CLS_BookInfo.eStatus.Disabled})

        Assert.Equal(CLS_BookInfo.eStatus.Disabled, confBloq.GetBook(id).Status)
        Assert.Null(confBloq.GetBook("eDisabled"))
        Assert.Equal(0, confBloq.GetBookId("eNoSuchBook"))
    End Sub

    ' J74
    <Fact>
    Public Sub Maestra_LooksUpABooksTablesByNameAndById()
        Register(7401, "eLookup", "eLookup_Enc", "eLookup_Det")
        Dim maestra As New CLS_MAESTRA()

        Assert.Equal("eLookup_Enc", maestra.GetHeaderTableName("eLookup"))
        Assert.Equal("eLookup_Enc", maestra.GetHeaderTableName(7401))
        Assert.Equal("eLookup_Det", maestra.GetDetailTableName("eLookup"))
        Assert.Equal("eLookup_Det", maestra.GetDetailTableName(7401))
        Dim transaction As New DataAccess.CLS_SqlCommandWithTransaction(SystemDb)
        Assert.Equal("eLookup_Enc", maestra.GetHeaderTableName("eLookup", transaction))
        transaction.RollBackTransaction()
        Assert.Null(maestra.GetHeaderTableName("eNoSuchBook"))
    End Sub

    ' J75
    <Fact>
    Public Sub Maestra_CreatesABooksTablesAndRenamesItsHeaderTable()
        Dim maestra As New CLS_MAESTRA()
        maestra.CreateTabEnc("eCreate_Enc", 7501)
        maestra.CreateTabDet("eCreate_Det", 7501)
        Register(7501, "eCreate", "eCreate_Enc", "eCreate_Det")

        Dim header As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM eCreate_Enc WHERE 1 = 0", SystemDb)
        Dim detail As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM eCreate_Det WHERE 1 = 0", SystemDb)
        Assert.Equal({"CVE_ENC", "CVE_BLOQ", "NUM_DOC", "FHA_ALTA", "FHA_CAMBIO", "USUARIO", "ULTIMOUSR", "ACTUALIZADO", "NUMDOCPADRE", "BLQPADRE", "CONT_ENC", "Concatenado"},
                     header.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal({"idDet", "CVE_BLOQ", "CVE_ENC", "NUM_DOC", "FHA_ALTA", "FHA_CAMBIO", "ACTUALIZADO", "USUARIO", "CONT_DET", "Concatenado"},
                     detail.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())

        Assert.True(maestra.ChangeBookHeaderTableName("eCreate", "eCreate_Hdr"))

        Assert.Equal("eCreate_Hdr", maestra.GetHeaderTableName(7501))
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM eCreate_Hdr")))
        Assert.True(IsDBNull(Exec("SELECT OBJECT_ID('eCreate_Enc')")))
    End Sub

    <Fact>
    Public Sub Maestra_ChangeBookId_RekeysTheRegistryAndTheBooksRows()
        Dim maestra As New CLS_MAESTRA()
        maestra.CreateTabEnc("eRekey_Enc", 7502)
        maestra.CreateTabDet("eRekey_Det", 7502)
        Register(7502, "eRekey", "eRekey_Enc", "eRekey_Det")
        Exec("INSERT INTO eRekey_Enc (CVE_BLOQ, NUM_DOC) VALUES (7502, 1)")

        Assert.True(maestra.ChangeBookId("eRekey", 7503))

        Assert.Equal("eRekey_Enc", maestra.GetHeaderTableName(7503))
        Assert.Equal(7503, CInt(Exec("SELECT CVE_BLOQ FROM eRekey_Enc WHERE NUM_DOC = 1")))
        Assert.Equal(0, CInt(Exec("SELECT COUNT(*) FROM p_Bloques WHERE Nombre_bloq = 'eRekey' AND Cve_bloq <> 7503")))
    End Sub

    ' The book engine (eBOOK.DataLayer.Functions)
    <Fact>
    Public Sub Functions_InsertinBook_FilesDetailRowsUnderTheDocument_AndUpdateinBookReplacesThem()
        Dim header As New List(Of CLS_FieldValues) From {New CLS_FieldValues("BookId", 9001, ModEnums.FieldType.Numero)}
        Dim details As New List(Of List(Of CLS_FieldValues)) From {
            New List(Of CLS_FieldValues) From {New CLS_FieldValues("Concatenado", "uno")},
            New List(Of CLS_FieldValues) From {New CLS_FieldValues("Concatenado", "dos")}}

        Dim numDoc As Integer = Functions.InsertinBook("iSpecialEvent_Sist", header, details)

        Dim cveEnc As Object = Exec("SELECT CVE_ENC FROM iSpecialEvent_Sist_Enc WHERE NUM_DOC = @p0 AND BookId = 9001", numDoc)
        Assert.Equal(2, CInt(Exec("SELECT COUNT(*) FROM iSpecialEvent_Sist_Det WHERE NUM_DOC = @p0 AND CVE_ENC = @p1", numDoc, cveEnc)))

        Dim replaced As New List(Of List(Of CLS_FieldValues)) From {New List(Of CLS_FieldValues) From {New CLS_FieldValues("Concatenado", "tres")}}
        Assert.Equal(1, Functions.UpdateinBook("iSpecialEvent_Sist", New List(Of CLS_FieldValues) From {New CLS_FieldValues("BookId", 9002, ModEnums.FieldType.Numero)}, replaced, numDoc))
        Assert.Equal("tres", Exec("SELECT Concatenado FROM iSpecialEvent_Sist_Det WHERE NUM_DOC = @p0", numDoc))
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM iSpecialEvent_Sist_Det WHERE NUM_DOC = @p0", numDoc)))
    End Sub

    <Fact>
    Public Sub Functions_WritesBlankNumbersAndEmptyDatesAsNull_AndRefusesAnUnregisteredBook()
        Dim numDoc As Integer = Functions.InsertinBook("iSpecialEvent_Sist", New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("BookId", "", ModEnums.FieldType.Numero),
            New CLS_FieldValues("FHA_CAMBIO", Date.MinValue, ModEnums.FieldType.Fecha),
            New CLS_FieldValues("ACTUALIZADO", "True", ModEnums.FieldType.SiNo)})

        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM iSpecialEvent_Sist_Enc WHERE NUM_DOC = @p0 AND BookId IS NULL AND FHA_CAMBIO IS NULL AND ACTUALIZADO = 1", numDoc)))
        Assert.Throws(Of Exception)(Sub() Functions.InsertinBook("eNoSuchBook", New List(Of CLS_FieldValues)))
    End Sub

End Class

' issue 11: templates, their fields, views, help tables, notes, variables and level configuration.
<Collection("StandIn")>
Public Class TemplateTests

    Public Sub New(ByVal Fixture As StandInFixture)
    End Sub

    ''' <summary>Runs one statement on the System database with @p0, @p1... bound to the values.</summary>
    Private Shared Function Exec(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using connection As New SqlConnection([GLOBAL].CONFIG.SystemConnectionString), command As New SqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Shared Function NewTemplate(ByVal description As String, Optional ByVal bookId As Integer = 0) As Integer
        Return New CLS_CONF_DOC With {.Desc_Doc = description, .Cve_Bloq = bookId}.Insert()
    End Function

    ' J56
    <Fact>
    Public Sub ConfDoc_InsertsReadsUpdatesFindsAndDeletesLogicallyTemplates()
        Dim firstId As Integer = New CLS_CONF_DOC With {.Desc_Doc = "tFacturas O'Neil", .Reporte = "rFacturas", .Cve_Bloq = 5601, .Version = "1"}.Insert()
        Dim secondId As Integer = NewTemplate("tRemisiones", 5601)
        Assert.True(firstId > 0)
        Assert.NotEqual(firstId, secondId)

        Dim first As New CLS_CONF_DOC(firstId)
        Assert.Equal("tFacturas O'Neil", first.Desc_Doc)
        Assert.Equal("rFacturas", first.Reporte)
        Assert.Equal("A"c, first.Estatus)
        Assert.Equal(256, first.Alto_Pnlenc)
        Assert.Equal(secondId, New CLS_CONF_DOC("tRemisiones").Cve_Doc)

        first.Version = "2"
        first.Update()
        Assert.Equal("2", New CLS_CONF_DOC(firstId).Version)
        Assert.Equal({firstId, secondId}, CLS_CONF_DOC.FindBy(New CLS_CONF_DOC With {.Cve_Bloq = 5601}).Select(Function(t) t.Cve_Doc).OrderBy(Function(i) i).ToArray())

        Assert.True(first.DeleteLogic())
        Assert.Equal(secondId, Assert.Single(CLS_CONF_DOC.FindBy(New CLS_CONF_DOC With {.Cve_Bloq = 5601})).Cve_Doc)
        Assert.Equal("D"c, New CLS_CONF_DOC(firstId).Estatus)
        Dim help As DataTable = CLS_CONF_DOC.GetSimpleHelpTable()
        Assert.Equal(1, help.Select("cve_doc = " & firstId).Length)
        Assert.Null(CLS_CONF_DOC.FindBy(Nothing))
    End Sub

    ' J65
    <Fact>
    Public Sub DocNum03_AddsReadsUpdatesFindsAndDeletesNumericFields()
        Dim templateId As Integer = NewTemplate("tNumericos")
        Dim importe As New CLS_Doc_Num03 With {.Cve_Doc = templateId, .Tipo_Sec = "E"c, .Nombre = "IMPORTE", .Nom_Col = "IMPORTE", .Dato_Num = "Importe", .Formula = "B+C", .Letra = CLS_Doc_Num03.GetLetter(0), .ActualizaChecka = False}
        Dim importeId As Integer = importe.Insert()
        Dim ivaId As Integer = New CLS_Doc_Num03 With {.Cve_Doc = templateId, .Tipo_Sec = "E"c, .Nombre = "IVA", .Nom_Col = "IVA", .Dato_Num = "I.V.A.", .Llave = "S", .Letra = CLS_Doc_Num03.GetLetter(26)}.Insert()

        Dim loaded As New CLS_Doc_Num03(importeId)
        Assert.Equal("Importe", loaded.Dato_Num)
        Assert.Equal("B+C", loaded.Formula)
        Assert.Equal("A", loaded.Letra)
        Assert.Equal(112S, loaded.Width)
        Assert.False(loaded.ActualizaChecka)
        Assert.Equal("AA", New CLS_Doc_Num03(ivaId).Letra)

        loaded.Dato_Num = "Importe de O'Neil"
        loaded.Width = 80
        Assert.Equal(1, loaded.Update())
        Dim updated As New CLS_Doc_Num03(importeId)
        Assert.Equal("Importe de O'Neil", updated.Dato_Num)
        Assert.Equal(80S, updated.Width)

        Assert.Equal({importeId, ivaId}, CLS_Doc_Num03.FindBy(New CLS_Doc_Num03 With {.Cve_Doc = templateId}).Select(Function(f) f.Id_Num).OrderBy(Function(i) i).ToArray())
        Assert.Equal(ivaId, Assert.Single(CLS_Doc_Num03.FindBy(New CLS_Doc_Num03 With {.Cve_Doc = templateId, .Nom_Col = "IVA"})).Id_Num)

        ' A key field (Llave 'S') is kept.
        Assert.Equal(0, New CLS_Doc_Num03(ivaId).Delete())
        Assert.Equal(1, updated.Delete())
        Assert.Equal(ivaId, Assert.Single(CLS_Doc_Num03.FindBy(New CLS_Doc_Num03 With {.Cve_Doc = templateId})).Id_Num)
    End Sub

    ' J83
    <Fact>
    Public Sub View_FindsListsAndNamesTheViewsOverATemplate()
        Dim templateId As Integer = NewTemplate("tVentas")
        Dim monthlyId As Integer = NewTemplate("vVentas por mes")
        Dim clientId As Integer = NewTemplate("vVentas de O'Neil")
        Dim cancelledId As Integer = NewTemplate("vVentas anuladas")
        For Each view In {Tuple.Create(monthlyId, "vVentas por mes", "1"), Tuple.Create(clientId, "vVentas de O'Neil", "1"), Tuple.Create(cancelledId, "vVentas anuladas", "0")}
            Exec("INSERT INTO VIEWS (CVE_DOC, DESC_DOC, PLANTILLAPADRE, ESTATUS, ALTO_PNLENC) VALUES (@p0, @p1, @p2, @p3, 256)", view.Item1, view.Item2, templateId, view.Item3)
        Next

        Dim found As CLS_VIEW() = New CLS_VIEW().FindBy(New CLS_VIEW With {.PlantillaPadre = templateId, .Estatus = "1"c})
        Assert.Equal({monthlyId, clientId}, found.Select(Function(v) v.Cve_Doc).ToArray())
        Assert.Equal("vVentas de O'Neil", found(1).Desc_Doc)
        Assert.Equal({monthlyId, clientId}, CLS_VIEW.GetSimpleHelpTable(templateId).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("CVE_DOC"))).ToArray())
        Assert.Empty(CLS_VIEW.GetSimpleHelpTable().Select("CVE_DOC = " & cancelledId))
        Assert.Equal(clientId, CLS_VIEW.GetViewId(" vVentas de O'Neil "))
        Assert.Equal(0, CLS_VIEW.GetViewId("vVentas anuladas"))
    End Sub

    ' J57
    <Fact>
    Public Sub ConfNivel_ReadsALevelByIdAndFindsLevelsByExample()
        Dim sales As Integer = CInt(Exec("INSERT INTO t_cfg_nivel (columna, col_descri, tipo, orden, tablero, ocultar, ShowPercentage, estatus) VALUES ('C1', 'Ventas de O''Neil', ' suma', 1, 5701, 1, 0, 'A'); SELECT SCOPE_IDENTITY()"))
        Dim costs As Integer = CInt(Exec("INSERT INTO t_cfg_nivel (columna, col_descri, tipo, orden, tablero, ocultar, ShowPercentage, estatus) VALUES ('C2', 'Costos', 'resta', 2, 5701, 0, 1, 'I'); SELECT SCOPE_IDENTITY()"))

        Dim level As New CLS_CONF_NIVEL(sales)
        Assert.Equal(sales, level.IdTablero)
        Assert.Equal("Ventas de O'Neil", level.Col_Descri)
        Assert.Equal(" SUMA", level.Tipo)
        Assert.Equal(5701, level.Tablero)
        Assert.True(level.Ocultar)
        Assert.False(level.ShowPercentage)

        Assert.Equal({sales, costs}, CLS_CONF_NIVEL.FindBy(New CLS_CONF_NIVEL With {.Tablero = 5701}).Select(Function(l) l.IdTablero).ToArray())
        Assert.Equal(sales, Assert.Single(CLS_CONF_NIVEL.FindBy(New CLS_CONF_NIVEL With {.Tablero = 5701, .Col_Descri = "Ventas de O'Neil"})).IdTablero)
        Assert.Equal(costs, Assert.Single(CLS_CONF_NIVEL.FindBy(New CLS_CONF_NIVEL With {.Columna = "C2", .Estatus = "I"})).IdTablero)
        Assert.Null(CLS_CONF_NIVEL.FindBy(New CLS_CONF_NIVEL With {.Tablero = 5799}))
        Assert.Throws(Of Exception)(Function() CLS_CONF_NIVEL.FindBy(Nothing))
    End Sub

    ' J81
    <Fact>
    Public Sub TabEst_InsertsReadsUpdatesAndFindsHelpTables_AndBindsABookField()
        Dim tabEst As New CLS_TAB_EST()
        Dim clientsId As Integer = tabEst.Insert(New CLS_TabEstInfo With {.Code = "81", .Description = "Clientes de O'Neil", .TableName = "TC_CLIENTES", .Field1 = "CLAVE", .Field2 = "NOMBRE", .Header1 = "Clave", .Header2 = "Nombre", .MultipleBookId = 8101})
        Dim suppliersId As Integer = tabEst.Insert(New CLS_TabEstInfo With {.Code = "82", .Description = "Proveedores", .TableName = "TC_PROVEEDORES", .Field1 = "CLAVE", .MultipleBookId = 8101, .Status = CLS_TabEstInfo.eStatus.Inactivo})

        Dim clients As CLS_TabEstInfo = tabEst.GetTab_Est(clientsId)
        Assert.Equal("Clientes de O'Neil", clients.Description)
        Assert.Equal("NOMBRE", clients.Field2)
        Assert.Equal(CLS_TabEstInfo.eStatus.Activo, clients.Status)
        Assert.Equal(CLS_TabEstInfo.eStatus.Inactivo, tabEst.GetTab_Est(suppliersId).Status)
        Assert.Equal(81, tabEst.GetTab_Est_("Clientes de O'Neil"))

        clients.Header2 = "Razón social"
        Assert.Equal(1, tabEst.Update(clients))
        Assert.Equal("Razón social", tabEst.GetTab_Est(clientsId).Header2)
        Assert.Equal({clientsId, suppliersId}, tabEst.FindBy(New CLS_TabEstInfo With {.MultipleBookId = 8101}).Select(Function(t) t.Id).ToArray())
        Assert.Equal(suppliersId, Assert.Single(tabEst.FindBy(New CLS_TabEstInfo With {.MultipleBookId = 8101, .TableName = "tc_proveedores"})).Id)

        Assert.Equal(1, tabEst.DeleteLogic(clientsId))
        Assert.Equal(0, tabEst.GetTab_Est_("Clientes de O'Neil"))
        Assert.Equal(1, tabEst.Delete(suppliersId))
        Assert.Null(tabEst.GetTab_Est(suppliersId))

        Dim bindingId As Integer = tabEst.GetBindingId("iSpecialEvent_Sist", "BookId", "Libro")
        Dim binding As CLS_TabEstInfo = tabEst.GetTab_Est(bindingId)
        Assert.Equal("iSpecialEvent_Sist_Enc", binding.TableName)
        Assert.Equal("BookId", binding.Field1)
        Assert.Equal(bindingId, tabEst.GetBindingId("iSpecialEvent_Sist", "BookId", "Libro"))
        Assert.Throws(Of Exception)(Function() tabEst.GetBindingId("", "BookId", "Libro"))
    End Sub

    ' J76
    <Fact>
    Public Sub NotasCampo_InsertsReadsUpdatesFindsAndDeletesFieldNotes()
        Dim firstId As Integer = New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601, .Num_Doc = 1, .Campo = "IMPORTE", .Tipo_Sec = "E"c, .Renglon = 0, .Nota = "Revisar con O'Neil"}.Insert()
        Dim secondId As Integer = New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601, .Num_Doc = 1, .Campo = "IVA", .Tipo_Sec = "D"c, .Renglon = 2, .Nota = "Tasa"}.Insert()
        Assert.True(firstId > 0)

        Dim first As New CLS_NOTAS_CAMPO(firstId)
        Assert.Equal("Revisar con O'Neil", first.Nota)
        Assert.Equal("E"c, first.Tipo_Sec)
        first.Nota = "Revisado"
        first.Renglon = 1
        Assert.Equal(1, first.Update())
        Assert.Equal("Revisado", New CLS_NOTAS_CAMPO(firstId).Nota)

        Assert.Equal({firstId, secondId}, CLS_NOTAS_CAMPO.findBy(New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601}).Select(Function(n) n.Id).ToArray())
        Assert.Equal(secondId, Assert.Single(CLS_NOTAS_CAMPO.findBy(New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601, .Campo = "IVA", .Tipo_Sec = "D"c})).Id)

        Assert.Equal(1, first.Delete())
        Assert.Equal(secondId, Assert.Single(CLS_NOTAS_CAMPO.findBy(New CLS_NOTAS_CAMPO With {.Cve_Bloq = 7601})).Id)
        Assert.Null(CLS_NOTAS_CAMPO.findBy(Nothing))
    End Sub

    ' J62
    <Fact>
    Public Sub ConfVariables_InsertsReadsUpdatesFindsAndDeletesVariables()
        Dim variable As New CLS_Conf_Variablesx With {.Variable = "vCliente", .Descripcion = "Cliente de O'Neil", .Tipo_Dato = "C", .TablaDato = "TC_CLIENTES", .Campo = "CLAVE", .Comparativo = "=", .Id_Conf = 6201, .HelpId = 3}
        variable.Insert()
        Call New CLS_Conf_Variablesx With {.Variable = "vFecha", .Descripcion = "Fecha", .Tipo_Dato = "D", .Id_Conf = 6201}.Insert()

        Dim found As List(Of CLS_Conf_Variablesx) = CLS_Conf_Variablesx.FindBy(New CLS_Conf_Variablesx With {.Id_Conf = 6201})
        Assert.Equal({"vCliente", "vFecha"}, found.Select(Function(v) v.Variable).ToArray())
        Dim client As New CLS_Conf_Variablesx(found(0).Id)
        Assert.Equal("Cliente de O'Neil", client.Descripcion)
        Assert.Equal(3, client.HelpId)

        client.DefValue = "C-01"
        client.Update()
        Assert.Equal("C-01", New CLS_Conf_Variablesx(client.Id).DefValue)
        Assert.Equal(client.Id, Assert.Single(CLS_Conf_Variablesx.FindBy(New CLS_Conf_Variablesx With {.Id_Conf = 6201, .Descripcion = "Cliente de O'%"})).Id)

        client.Delete()
        Assert.Equal("vFecha", Assert.Single(CLS_Conf_Variablesx.FindBy(New CLS_Conf_Variablesx With {.Id_Conf = 6201})).Variable)
        Assert.Throws(Of Exception)(Function() New CLS_Conf_Variablesx(0))
    End Sub

    ' J82
    <Fact>
    Public Sub Template_FillsItsBooksContentTables_AndKeepsItsKeyAndNumericFieldsInStep()
        Dim templateId As Integer = NewTemplate("tPedidos")
        Exec(String.Format("CREATE TABLE [{0}_tit] (cve_subtit NVARCHAR(50), desc_subtit NVARCHAR(255), idioma NVARCHAR(10), cve_tit NVARCHAR(50), cve_doc NVARCHAR(50), formato_num INT)", templateId))
        Exec(String.Format("CREATE TABLE [{0}] (cve_tit NVARCHAR(50), cve_doc NVARCHAR(50), desc_tit NVARCHAR(255), posicion INT, formato_num INT)", templateId))
        Dim title As String = "INSERT INTO software_licenses.internationalization (language, cve_doc, cve_tit, cve_subtit, description, position) VALUES (@p0, @p1, @p2, 'KISEG_SUMARIO', @p3, @p4)"
        Exec(title, "es", "LTEXT_KI_TOOLS", "ETIQUETAS_BASICAS", "Sumario", 1)
        Exec(title, "en", "LTEXT_KI_TOOLS", "ETIQUETAS_BASICAS", "Summary", 1)
        Exec(title, "es", CStr(templateId), templateId & "_kktt3", "Cuadros del pedido", 2)
        Exec(title, "es", "tOtra", "tOtra_kktt3", "Cuadros de otra plantilla", 3)

        Dim template As New CLS_Template(templateId)
        Assert.Equal("tPedidos", template.Desc_Doc)
        template.CheckRelatedBookStruct()
        Assert.Equal({"en", "es", "es"}, DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT idioma FROM [{0}_tit] WHERE cve_tit = '{0}_kktt3' AND cve_doc = '{0}' ORDER BY idioma", templateId), [GLOBAL].CONFIG.SystemConnectionString).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal("Cuadros del pedido", Exec(String.Format("SELECT desc_tit FROM [{0}] WHERE posicion = 2 AND formato_num = 4", templateId)))
        Assert.Equal(1, CInt(Exec(String.Format("SELECT COUNT(*) FROM [{0}]", templateId))))

        Dim key As New CLS_TemplateFieldInfo With {.FieldType = "Container", .TemplateId = templateId, .SectionType = "E"c, .FieldName = "CLIENTE", .Description = "Cliente", .Coord_X = 5, .Coord_Y = 5, .TabIndex = 1}
        Dim amount As New CLS_Doc_Num03 With {.Tipo_Sec = "E"c, .Nombre = "IMPORTE", .Nom_Col = "IMPORTE", .Dato_Num = "Importe"}
        Dim fields As New ArrayList From {key, amount, New CLS_Doc_Num03 With {.Tipo_Sec = "E"c, .Dato_Num = "Sin nombre"}}
        template.VerifyTemplateFields([GLOBAL].CONFIG.SystemConnectionString, fields)
        key.Description = "Cliente de O'Neil"
        key.Coord_Y = 25
        amount.Dato_Num = "Importe total"
        template.VerifyTemplateFields([GLOBAL].CONFIG.SystemConnectionString, fields)

        Assert.Equal("Cliente de O'Neil", Exec("SELECT Dato_Cve FROM DOC_CVE WHERE Cve_Doc = @p0 AND Tipo_Sec = 'E' AND Nom_Col = 'CLIENTE' AND Coord_Y = 25", templateId))
        Assert.Equal(1, CInt(Exec("SELECT COUNT(*) FROM DOC_CVE WHERE Cve_Doc = @p0", templateId)))
        Assert.Equal("Importe total", Assert.Single(CLS_Doc_Num03.FindBy(New CLS_Doc_Num03 With {.Cve_Doc = templateId})).Dato_Num)

        ' For the Checka module only fields not yet marked as updated there change: the numeric field was
        ' inserted marked, the key field not.
        key.Description = "Cliente final"
        amount.Dato_Num = "Importe neto"
        template.VerifyTemplateFields([GLOBAL].CONFIG.SystemConnectionString, fields, True)
        Assert.Equal("Cliente final", Exec("SELECT Dato_Cve FROM DOC_CVE WHERE Cve_Doc = @p0", templateId))
        Assert.Equal("Importe total", Assert.Single(CLS_Doc_Num03.FindBy(New CLS_Doc_Num03 With {.Cve_Doc = templateId})).Dato_Num)
    End Sub

    <Fact>
    Public Sub Template_FindsTemplatesByExample_AndItsSimpleHelpGivesIdAndName()
        Dim parentId As Integer = NewTemplate("tPadre")
        Dim firstChild As Integer = New CLS_CONF_DOC With {.Desc_Doc = "tHija A", .PlantillaPadre = parentId}.Insert()
        Dim secondChild As Integer = New CLS_CONF_DOC With {.Desc_Doc = "tHija B", .PlantillaPadre = parentId}.Insert()

        Assert.Equal({firstChild, secondChild}, CLS_Template.FindBy(New CLS_Template With {.PlantillaPadre = parentId}).Select(Function(t) t.Cve_Doc).OrderBy(Function(i) i).ToArray())
        Dim help As CLS_Template = Assert.Single(CLS_Template.SimpleHelp_FindBy(New CLS_Template With {.PlantillaPadre = parentId, .Desc_Doc = "tHija B"}))
        Assert.Equal(secondChild, help.Cve_Doc)
        Assert.Equal("tHija B", help.Desc_Doc)
        Assert.Contains("No se proporciono un objeto template", Assert.Throws(Of Exception)(Function() CLS_Template.FindBy(Nothing)).Message)
    End Sub

    ' J47, J48 (CLS_HELP, CLS_NOTAS in eBOOK/DataLayer/11_NOTAS.vb): 11_NOTAS stays out of the build until
    ' InternalBooks/CLS_TemplateFilters (issue 17) joins it; then remove the 11_NOTAS Compile Remove line and
    ' uncomment these two tests (they passed with 11_NOTAS compiled against a bare CLS_TemplateFilters).
    '' J47
    '<Fact>
    'Public Sub Help_ReadsAHelpTablesRowsFromItsBook_AndChecksAValueIsInIt()
    '    Dim maestra As New CLS_MAESTRA()
    '    maestra.CreateTabEnc("eClientes_Enc", 4701)
    '    Exec("ALTER TABLE eClientes_Enc ADD CLAVE NVARCHAR(20) NULL, NOMBRE NVARCHAR(100) NULL, ID_TAB_EST INT NULL")
    '    Exec("INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT) VALUES (4701, 'eClientes', 'eClientes_Enc')")
    '    Dim help As New CLS_HELP()
    '    Dim helpId As Integer = help.Insert(New CLS_TabEstInfo With {.Code = "47", .Description = "Clientes", .TableName = "eClientes_Enc", .Field1 = "CLAVE", .Field2 = "NOMBRE", .Header1 = "Clave", .Header2 = "Nombre"})
    '    For Each client In {Tuple.Create("C-02", "O'Neil"), Tuple.Create("C-01", "Acme")}
    '        Functions.InsertinBook("eClientes", New List(Of CLS_FieldValues) From {
    '            New CLS_FieldValues("CLAVE", client.Item1, ModEnums.FieldType.Texto),
    '            New CLS_FieldValues("NOMBRE", client.Item2, ModEnums.FieldType.Texto),
    '            New CLS_FieldValues("ID_TAB_EST", helpId, ModEnums.FieldType.Numero)})
    '    Next
    '
    '    Dim helpInfo As CLS_TabEstInfo = help.GetHelp(helpId)
    '    Assert.Equal("eClientes_Enc", helpInfo.TableName)
    '    Dim rows As DataTable = help.GetHelpTable(helpInfo, Nothing)
    '    Assert.Equal({"C-01", "C-02"}, rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CLAVE"))).ToArray())
    '    Assert.Equal("O'Neil", rows.Rows(1)("NOMBRE"))
    '    Assert.Equal("C-02", Assert.Single(help.GetHelpTable(helpInfo, "WHERE NOMBRE = 'O''Neil'").Rows)("CLAVE"))
    '    Assert.True(help.ChkifExistsinHelp(helpInfo, "C-01"))
    '    Assert.False(help.ChkifExistsinHelp(helpInfo, "C-09"))
    '    Assert.Throws(Of Exception)(Function() help.ChkifExistsinHelp(Nothing, "C-01"))
    'End Sub
    '
    '' J48
    '<Fact>
    'Public Sub Notas_InsertsUpdatesAndReadsTheNotesOfADocument()
    '    Call New CLS_NOTAS With {.TabName = "eNotas_Enc", .Num_Doc = 1, .Nota = "Entregar a O'Neil"}.Insert()
    '    Call New CLS_NOTAS With {.TabName = "eNotas_Enc", .Num_Doc = 2, .Nota = "Otra"}.Insert()
    '
    '    Dim note As New CLS_NOTAS("eNotas_Enc", 1)
    '    Assert.True(note.Id > 0)
    '    Assert.Equal("Entregar a O'Neil", note.Nota)
    '    note.Nota = "Entregado"
    '    note.Update()
    '    Assert.Equal("Entregado", New CLS_NOTAS("eNotas_Enc", 1).Nota)
    '    Assert.Equal("Otra", New CLS_NOTAS("eNotas_Enc", 2).Nota)
    '    Assert.Equal(0, New CLS_NOTAS("eNotas_Enc", 3).Id)
    'End Sub

End Class
