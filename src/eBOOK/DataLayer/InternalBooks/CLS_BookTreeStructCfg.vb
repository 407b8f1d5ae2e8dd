' Reads, writes and queries tree-structure configuration records for internal books, resolving the
' physical table behind the "TreeStructCfg_Sist" book through CLS_MAESTRA before every query.
' GetEntityObject(DataRow) is the single mapper from a result row to a CLS_BookTreeStructCfgInfo,
' and both the by-id lookup and FindBy feed their rows through it. Each mapped row also loads its
' field configuration via CLS_BookTreeStructFields.FindBy, so reading N rows issues N further
' lookups. Insert and Update send the same column set to the shared InternalBooks functions, with
' booleans stored as 1/0. The tree-view, hierarchy and report methods query either the displayed
' book's own table or this configuration table directly.
Imports System.Text
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace eBOOK.DataLayer.InternalBooks
''' <summary>
''' Every method that builds SQL reads ConnectionString, so it must be set (by the constructor or by
''' the caller) before any call.
''' </summary>
Public Class CLS_BookTreeStructCfg
    ''' <summary>
    ''' Book name handed to CLS_MAESTRA.GetHeaderTableName to find the table that actually stores
    ''' these configurations.
    ''' </summary>
    Public Const BookName As String = "TreeStructCfg_Sist"
    Public Property ConnectionString As String
    ''' <summary>
    ''' Leaves ConnectionString unset when the global configuration is missing or its connection
    ''' string is empty, so callers in that situation must assign it themselves.
    ''' </summary>
    Public Sub New()
        If Not [GLOBAL].CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing, rather than throwing, when the table name cannot be resolved or no row has
    ''' that id; only the first matching row is mapped.
    ''' </summary>
    Public Function GetEntityObject(Id As Long) As CLS_BookTreeStructCfgInfo
        Dim retval As CLS_BookTreeStructCfgInfo = Nothing
        Try
            ' The table name is inserted into the SQL text as returned, while Id is a Long, so
            ' String.Format can only place digits there.
            Dim tbl As String = New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(tbl) Then
                Dim dt As DataTable = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = {2}", tbl, "id", Id), Me.ConnectionString)
                If Not dt Is Nothing Then
                    If dt.Rows.Count > 0 Then
                        Dim row As DataRow = dt.Rows(0)
                        retval = GetEntityObject(row)
                    End If
                End If

            End If
        Catch ex As Exception
            ' Exceptions are written to the console and then rethrown to the caller.
            Console.WriteLine(String.Format("{0}", ex.Message))
            Throw ex
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Only the id value read here drives the nested field-configuration lookup, so a row with a
    ''' null id leaves Id at its default and loads fields for that value.
    ''' </summary>
    Public Function GetEntityObject(Row As DataRow) As CLS_BookTreeStructCfgInfo
        Dim retval As CLS_BookTreeStructCfgInfo
        Try
            Dim entity As New CLS_BookTreeStructCfgInfo
            If Not Row Is Nothing Then
                With entity
                    ' Each nullable column is checked with IsDBNull first, because assigning
                    ' DBNull to a typed property would fail.
                    If Not IsDBNull(Row("id")) Then
                        .Id = Row("id")
                    End If
                    ' The Activo column is what feeds AllowAddNew; Insert and Update write it back
                    ' from the same property.
                    If Not IsDBNull(Row("Activo")) Then
                        ' Flags are only ever cleared here: a 0 sets False, while 1 or null leaves
                        ' whatever value the new entity already holds.
                        If Row("Activo") = 0 Then
                            .AllowAddNew = False
                        End If
                    End If
                    If Not IsDBNull(Row("AllowEdit")) Then
                        If Row("AllowEdit") = 0 Then
                            .AllowEdit = False
                        End If
                    End If
                    If Not IsDBNull(Row("AllowExportExcel")) Then
                        If Row("AllowExportExcel") = 0 Then
                            .AllowExportExcel = False
                        End If
                    End If
                    If Not IsDBNull(Row("AllowMoveTree")) Then
                        If Row("AllowMoveTree") = 0 Then
                            .AllowMoveTree = False
                        End If
                    End If
                    If Not IsDBNull(Row("AllowPrintPreview")) Then
                        If Row("AllowPrintPreview") = 0 Then
                            .AllowPrintPreview = False
                        End If
                    End If
                    If Not IsDBNull(Row("AllowDelete")) Then
                        If Row("AllowDelete") = 0 Then
                            .AllowDelete = False
                        End If
                    End If
                    If Not IsDBNull(Row("Bookid")) Then
                        ' The null check uses "Bookid" and the read uses "bookid"; DataRow column
                        ' lookup by name falls back to a case-insensitive match, so both resolve
                        ' to the same column.
                        .BookId = Row("bookid")
                    End If
                    ' These three columns are read without a null check, since DBNull.ToString
                    ' yields an empty string, so a null codigo, Titulo or FieldParentName becomes
                    ' "".
                    .Code = Row("codigo").ToString.Trim()
                    .Title = Row("Titulo").ToString.Trim()
                    .ParentFieldName = Row("FieldParentName").ToString.Trim
                    If Not IsDBNull(Row("BookCategoryId")) Then
                        .BookCategoryId = Row("BookCategoryId")
                    End If
                    If Not IsDBNull(Row("IsAccountingCatalog")) Then
                        .IsAccountingCatalog = Row("IsAccountingCatalog")
                    End If
                    If Not IsDBNull(Row("AccountCaracterNumber")) Then
                        .AccountCaracterNumber = Row("AccountCaracterNumber")
                    End If
                    ' Field configuration is matched to this record through TreeCfgId, so it must
                    ' run after Id has been assigned above.
                    Dim FCfg As New CLS_BookTreeStructFieldInfo
                    FCfg.TreeCfgId = .Id
                    .FieldCfg = CLS_BookTreeStructFields.FindBy(FCfg)
                End With
                retval = entity
            Else
                ' A Nothing row is reported as an exception instead of returning Nothing, unlike
                ' the by-id overload.
                Throw New Exception("La Fila no existe!")
            End If
            Return retval
        Catch ex As Exception
            Console.WriteLine(String.Format("{0}", ex.Message))
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns whatever InsertinBook returns; id is not among the fields sent.
    ''' </summary>
    Public Function Insert(TreeCfgInfo As CLS_BookTreeStructCfgInfo) As Integer
        Try
            Dim retval As Integer
            Dim FieldValues As New List(Of CLS_FieldValues)
            With TreeCfgInfo
                ' Each CLS_FieldValues pairs a column name with its value and FieldType; codigo is
                ' the one marked Clave.
                FieldValues.Add(New CLS_FieldValues("bookid", .BookId, FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("codigo", .Code, FieldType.Clave))
                FieldValues.Add(New CLS_FieldValues("Titulo", .Title, FieldType.Texto))
                ' IIf converts each Boolean to 1 or 0, matching the "= 0" test GetEntityObject
                ' uses when reading back.
                FieldValues.Add(New CLS_FieldValues("Activo", IIf(.AllowAddNew, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowEdit", IIf(.AllowEdit, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowExportExcel", IIf(.AllowExportExcel, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowMoveTree", IIf(.AllowMoveTree, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowPrintPreview", IIf(.AllowPrintPreview, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowDelete", IIf(.AllowDelete, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("FieldParentName", .ParentFieldName, FieldType.Texto))
                FieldValues.Add(New CLS_FieldValues("BookCategoryId", .BookCategoryId, FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("IsAccountingCatalog", IIf(.IsAccountingCatalog, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AccountCaracterNumber", .AccountCaracterNumber, FieldType.Numero))
            End With
            ' The Nothing argument is passed in the same position by Update as well.
            retval = Common.DataLayer.InternalBooks.Functions.InsertinBook(BookName, FieldValues, Nothing, Me.ConnectionString)
            Return retval
        Catch ex As Exception
            Console.WriteLine(String.Format("{0}", ex.Message))
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Unlike Insert, failures are not rethrown: they are logged and reported as -1, so callers
    ''' must test the result.
    ''' </summary>
    Public Function Update(TreeCfgInfo As CLS_BookTreeStructCfgInfo) As Long
        Dim retval As Long
        Try
            Dim FieldValues As New List(Of CLS_FieldValues)
            With TreeCfgInfo
                ' id is sent among the field values here and also passed separately as the row key
                ' to UpdateinBook.
                FieldValues.Add(New CLS_FieldValues("id", .Id, FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("Bookid", .BookId, FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("codigo", .Code, FieldType.Clave))
                FieldValues.Add(New CLS_FieldValues("Titulo", .Title, FieldType.Texto))
                FieldValues.Add(New CLS_FieldValues("Activo", IIf(.AllowAddNew, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowEdit", IIf(.AllowEdit, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowExportExcel", IIf(.AllowExportExcel, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowMoveTree", IIf(.AllowMoveTree, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowPrintPreview", IIf(.AllowPrintPreview, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AllowDelete", IIf(.AllowDelete, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("FieldParentName", .ParentFieldName, FieldType.Texto))
                FieldValues.Add(New CLS_FieldValues("BookCategoryId", .BookCategoryId, FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("IsAccountingCatalog", IIf(.IsAccountingCatalog, 1, 0), FieldType.Numero))
                FieldValues.Add(New CLS_FieldValues("AccountCaracterNumber", .AccountCaracterNumber, FieldType.Numero))
            End With
            retval = Common.DataLayer.InternalBooks.Functions.UpdateinBook(BookName, FieldValues, Nothing, TreeCfgInfo.Id, Me.ConnectionString)
            Return retval
        Catch ex As Exception
            Console.WriteLine(String.Format("{0}", ex.Message))
            ' Returns -1 on any exception, including a Nothing argument, which fails at the first
            ' field access.
            retval = -1
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Returns True whenever the table resolves, even if no row had that id; only a missing table
    ''' throws.
    ''' </summary>
    Public Function [Delete](Id As Integer) As Boolean
        Dim tbl As String = New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)
        If Not String.IsNullOrEmpty(tbl) Then
            ' Id is an Integer, so the formatted DELETE can only contain a number in that
            ' position.
            SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE id = {1}", tbl, Id), Me.ConnectionString)
            Return True
        Else
            Throw New Exception(String.Format("No existe el maestro {0}", BookName))
        End If
    End Function
    ''' <summary>
    ''' Works by example: every property that differs from a freshly constructed
    ''' CLS_BookTreeStructCfgInfo becomes a filter clause. For instance, a probe whose only changes
    ''' are BookId 5 and Code "AB" yields the bookid equality clause, the AND clause, the codigo
    ''' LIKE clause with the escaped "AB", then the trailing id clause. Permission flags and
    ''' IsAccountingCatalog are never filters. Returns Nothing, not an empty list, when nothing
    ''' matches.
    ''' </summary>
    Public Function FindBy(TreeCfgInfo As CLS_BookTreeStructCfgInfo) As List(Of CLS_BookTreeStructCfgInfo)
        Dim retval As List(Of CLS_BookTreeStructCfgInfo) = Nothing
        Try
            If Not TreeCfgInfo Is Nothing Then
                Dim Bok As New CLS_MAESTRA

                Dim tbl As String = Bok.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(tbl) Then
                    ' A default instance supplies the baseline values; a probe property equal to
                    ' its default cannot be searched for.
                    Dim TreeInfoBase As New CLS_BookTreeStructCfgInfo
                    With TreeInfoBase
                        Dim sFiltro As New StringBuilder
                        ' Inside this nested With, a leading dot refers to the probe TreeCfgInfo,
                        ' so the baseline must be named explicitly as TreeInfoBase.
                        With TreeCfgInfo
                            If .BookId <> TreeInfoBase.BookId Then
                                If sFiltro.ToString.Trim <> String.Empty Then
                                    sFiltro.Append(CONSTANTES.CONSTANTES_FINDBY.AND_CLAUSE)
                                End If
                                sFiltro.Append(String.Format(CONSTANTES.CONSTANTES_FINDBY.WHERE_FIELD_IGUAL_VALUE, "bookid", .BookId))
                            End If
                            If .Id <> TreeInfoBase.Id Then
                                If sFiltro.ToString.Trim <> String.Empty Then
                                    sFiltro.Append(CONSTANTES.CONSTANTES_FINDBY.AND_CLAUSE)
                                End If
                                sFiltro.Append(String.Format(CONSTANTES.CONSTANTES_FINDBY.WHERE_FIELD_IGUAL_VALUE, "id", .Id))
                            End If
                            ' Title is compared after Trim and ToUpper, so a probe whose Title is
                            ' Nothing throws here, and the failure surfaces from the Catch below
                            ' as a plain Exception.
                            If .Title.Trim.ToUpper() <> TreeInfoBase.Title.Trim.ToUpper() Then
                                If sFiltro.ToString.Trim <> String.Empty Then
                                    sFiltro.Append(CONSTANTES.CONSTANTES_FINDBY.AND_CLAUSE)
                                End If
                                sFiltro.Append(String.Format(CONSTANTES.CONSTANTES_FINDBY.WHERE_FIELD_LIKE_VALUE, "Titulo", Procnasa.Funciones.sqlEscape(.Title)))
                            End If
                            ' Code and ParentFieldName compare case-insensitively, and their text
                            ' is passed through sqlEscape before going into a LIKE clause.
                            If String.Compare(.Code, TreeInfoBase.Code, True) <> 0 Then
                                If sFiltro.ToString.Trim <> String.Empty Then
                                    sFiltro.Append(CONSTANTES.CONSTANTES_FINDBY.AND_CLAUSE)
                                End If
                                sFiltro.Append(String.Format(CONSTANTES.CONSTANTES_FINDBY.WHERE_FIELD_LIKE_VALUE, "codigo", Procnasa.Funciones.sqlEscape(.Code)))
                            End If
                            If String.Compare(.ParentFieldName, TreeInfoBase.ParentFieldName, True) <> 0 Then
                                If sFiltro.ToString.Trim <> String.Empty Then
                                    sFiltro.Append(CONSTANTES.CONSTANTES_FINDBY.AND_CLAUSE)
                                End If
                                sFiltro.Append(String.Format(CONSTANTES.CONSTANTES_FINDBY.WHERE_FIELD_LIKE_VALUE, "FieldParentName", Procnasa.Funciones.sqlEscape(.ParentFieldName)))
                            End If
                            If .BookCategoryId <> TreeInfoBase.BookCategoryId Then
                                If sFiltro.ToString.Trim <> String.Empty Then
                                    sFiltro.Append(CONSTANTES.CONSTANTES_FINDBY.AND_CLAUSE)
                                End If
                                sFiltro.Append(String.Format(CONSTANTES.CONSTANTES_FINDBY.WHERE_FIELD_IGUAL_VALUE, "BookCategoryId", .BookCategoryId))
                            End If
                            If .AccountCaracterNumber <> TreeInfoBase.AccountCaracterNumber Then
                                If sFiltro.ToString.Trim <> String.Empty Then
                                    sFiltro.Append(CONSTANTES.CONSTANTES_FINDBY.AND_CLAUSE)
                                End If
                                sFiltro.Append(String.Format(CONSTANTES.CONSTANTES_FINDBY.WHERE_FIELD_IGUAL_VALUE, "AccountCaracterNumber", .AccountCaracterNumber))
                            End If
                        End With
                        ' The id clause is always added last, so the string handed to
                        ' SELECT_ALL_FROM_ID is never empty even when no property differs from its
                        ' default.
                        If sFiltro.ToString.Trim <> String.Empty Then
                            sFiltro.Append(CONSTANTES.CONSTANTES_FINDBY.AND_CLAUSE)
                        End If
                        sFiltro.Append(String.Format(CONSTANTES.CONSTANTES_FINDBY.WHERE_FIELD_IS_NOT_NULL, "id"))
                        Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format(CONSTANTES.FORMATO_SENTENCIAS_SQL.SELECT_ALL_FROM_ID, tbl, sFiltro.ToString), Me.ConnectionString)
                        If Not dt Is Nothing Then
                            If dt.Rows.Count > 0 Then
                                ' Each row goes through GetEntityObject, so every match also
                                ' triggers its own field-configuration query.
                                Dim retList As New List(Of CLS_BookTreeStructCfgInfo)
                                For Each row As DataRow In dt.Rows
                                    retList.Add(GetEntityObject(row))
                                Next
                                retval = retList
                            End If
                        End If
                    End With
                Else
                    Throw New Exception(String.Format("No exsite el maestro con nombre {0}", BookName))
                End If
            Else
                Throw New Exception(CONSTANTES.MENSAJE_COMUNES.OBJECT_ENTRY_IS_NOTHING)
            End If
        Catch ex As Exception
            Dim Mensaje As String = String.Format("{0}", ex.Message)
            Console.WriteLine(Mensaje)
            ' Every failure, including the guard exceptions above, is rethrown as a new plain
            ' Exception carrying only the message.
            Throw New Exception(Mensaje)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Builds a flat id/parent/fields result for a tree control. Unlike the other methods, it
    ''' queries the table of the book given by BookId, not this configuration book. It returns
    ''' Nothing when that table name cannot be resolved.
    ''' </summary>
    Public Function GetSimpleTreeView(BookId As Integer, ParentFieldName As String, FieldCfg As List(Of CLS_BookTreeStructFieldInfo)) As DataTable
        Dim retval As DataTable = Nothing
        Try
            If Not FieldCfg Is Nothing AndAlso FieldCfg.Count > 0 Then
                Dim strFields As New StringBuilder
                For Each FldCfgInfo As CLS_BookTreeStructFieldInfo In FieldCfg
                    With FldCfgInfo
                        ' Each fragment starts with a comma because it is appended after the
                        ' parent column. Both the field name and its description go through
                        ' QuoteName, so the description becomes the output column name.
                        strFields.Append(String.Format(",{0} AS {1}", QuoteName(.FieldName), QuoteName(.FieldDescription)))
                    End With
                Next
                Dim tbl As String = New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookId)
                If Not String.IsNullOrEmpty(tbl) Then
                    Dim sqlQuery As New StringBuilder
                    ' For parent "padre" and a single field "codigo" described as "Código", the
                    ' finished query reads SELECT id AS [ID],[padre],[codigo] AS [Código] FROM
                    ' table, then ORDER BY [codigo].
                    sqlQuery.Append(String.Format("SELECT {0} AS [ID],{1}", "id", QuoteName(ParentFieldName)))
                    sqlQuery.Append(strFields.ToString)
                    sqlQuery.Append(String.Format(" FROM {0}", tbl))
                    sqlQuery.Append(" ")
                    ' Sorting uses only the first configured field, so the order of FieldCfg
                    ' decides the display order.
                    sqlQuery.Append(String.Format(" ORDER BY {0}", QuoteName(FieldCfg(0).FieldName)))
                    retval = SqlHelper.ExecuteDatatable(sqlQuery.ToString, Me.ConnectionString)
                End If
            Else
                Throw New Exception("La configuración de Vista de campos no fueinicializada!")
            End If
        Catch ex As Exception
            Dim mEx As String = String.Format("Error al Obtener datos de la vista del Arbol.{0}", ex.Message)
            Console.WriteLine(mEx)
            Throw New Exception(mEx)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Each supplied row must expose "ParentField" and "RowId" columns. Every row gets its own
    ''' UPDATE setting the parent column for that id.
    ''' </summary>
    Public Function UpdateTreeHierarchy(BookId As Integer, ParentFieldName As String, Rows() As DataRow) As Boolean
        Dim retval As Boolean
        Try
            ' A Nothing array throws, but an empty array skips the database and still returns
            ' True.
            If Not Rows Is Nothing Then
                If Rows.Length > 0 Then
                    Dim sTbl As String = New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookId)
                    ' Only the parent column name goes into the SQL text, bracket-quoted; the
                    ' values travel as parameters.
                    Dim sUpdate As String = String.Format("UPDATE {0} SET {1} = @ParentField WHERE id = @RowId", sTbl, QuoteName(ParentFieldName))

                    Dim row As DataRow
                    ' One connection serves all rows with no transaction around them, so if a
                    ' later row fails, the earlier updates stay applied.
                    Using cn As New SqlConnection(Me.ConnectionString)
                        cn.Open()
                        For Each row In Rows
                            Using cmd As New SqlCommand(sUpdate, cn)
                                ' AddWithValue infers each parameter type from the DataRow value.
                                cmd.Parameters.AddWithValue("@ParentField", row("ParentField"))
                                cmd.Parameters.AddWithValue("@RowId", row("RowId"))
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                    End Using
                End If
                retval = True
            Else
                Throw New Exception("no ha definido los registros!")
            End If
        Catch ex As Exception
            Dim sEx As String = String.Format("Error al insertar en el maestro historico\n\r{0}", ex.Message)
            Console.WriteLine(sEx)
            Throw New Exception(sEx)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Returns every column of every configuration row, ordered by Id, and throws when the table
    ''' cannot be resolved.
    ''' </summary>
    Public Function GetSimpleReport() As DataTable
        Dim retval As DataTable
        Dim tbl As String = String.Empty
        Try
            tbl = New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(tbl) Then
                Dim sqlQuery As New StringBuilder
                sqlQuery.AppendLine("SELECT * ")
                sqlQuery.AppendLine(String.Format("FROM {0}", tbl))
                sqlQuery.AppendLine("ORDER BY Id")
                retval = SqlHelper.ExecuteDatatable(sqlQuery.ToString, Me.ConnectionString)
            Else
                Throw New Exception(String.Format("No existe el maestro {0}", BookName))
            End If
        Catch ex As Exception
            Dim mEx As String = String.Format("Error al obtener el informe simple.{0}", ex.Message)
            Console.WriteLine(mEx)
            Throw New Exception(mEx)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Produces a two-column lookup list: the id, shown under the caption "Id Configuración", and
    ''' Titulo, ordered by Id.
    ''' </summary>
    Public Function GetSimpleHelpTable() As DataTable
        Dim retval As DataTable
        Const colTitle As String = "Titulo"
        Dim tbl As String = String.Empty
        Try
            tbl = New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(tbl) Then
                Dim sqlQuery As New StringBuilder
                sqlQuery.AppendLine(String.Format("SELECT {0} AS [Id Configuración],{1}", "id", colTitle))
                sqlQuery.AppendLine(String.Format("FROM {0}", tbl))
                sqlQuery.AppendLine("ORDER BY Id")
                retval = SqlHelper.ExecuteDatatable(sqlQuery.ToString, Me.ConnectionString)
            Else
                Throw New Exception(String.Format("No existe el maestro {0}", BookName))
            End If
        Catch ex As Exception
            ' The message text is the same one GetSimpleReport uses for its own failures.
            Dim mEx As String = String.Format("Error al obtener el informe simple.{0}", ex.Message)
            Console.WriteLine(mEx)
            Throw New Exception(mEx)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Wraps an identifier in brackets and doubles any closing bracket inside it, so "a]b" becomes
    ''' "[a]]b]"; Nothing becomes "[]".
    ''' </summary>
    Private Shared Function QuoteName(name As String) As String
        Return "[" & If(name, String.Empty).Replace("]", "]]") & "]"
    End Function
End Class
End Namespace
