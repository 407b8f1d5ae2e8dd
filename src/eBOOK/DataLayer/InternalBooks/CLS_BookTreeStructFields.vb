' Reads, inserts, updates, searches and deletes rows that describe the fields of a tree structure,
' in a book table whose physical name is looked up at runtime from BookName through
' GetHeaderTableName. The Id lookup and FindBy put the table name and filter values straight into
' SQL text, then turn each returned DataRow into an entity through the row overload of
' GetEntityObject. Insert and Update turn an entity into a list of column, value and type entries
' and pass it to the shared book insert and update helpers. ClearPreviousFields deletes every row
' for one TreeCfgId. Errors are written to the console and thrown again, except in Update, which
' returns -1.
#Region "Imports"

Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

#End Region

#Region "cls_BookTree_Structure"
Namespace eBOOK.DataLayer.InternalBooks
Public Class CLS_BookTreeStructFields

#Region "Properties"
    ''' <summary>
    ''' Logical book key passed to every helper; the real table name is resolved from it, so
    ''' changing this value redirects every method to another table.
    ''' </summary>
    Public Const BookName As String = "TreeStructFields_Sist"

#End Region


    ''' <summary>
    ''' Returns Nothing when the table name cannot be resolved or no row has this Id; if several
    ''' rows match, only the first is mapped.
    ''' </summary>
    Public Shared Function GetEntityObject(Id As Long) As CLS_BookTreeStructFieldInfo

        Try
            Dim table_name As String = eBOOK.Functions.GetHeaderTableName(BookName)
            Dim dTabla As System.Data.DataTable
            Dim Entity As CLS_BookTreeStructFieldInfo = Nothing

            If Not String.IsNullOrEmpty(table_name) Then
                ' Id is a Long, so formatting it into the query text gives a plain number with no
                ' quoting.
                dTabla = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(
                String.Format("SELECT * FROM {0} WHERE {1}={2}", table_name, "Id", Id),
                LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                If dTabla IsNot Nothing Then
                    If dTabla.Rows.Count > 0 Then
                        Entity = GetEntityObject(dTabla.Rows(0))
                    End If
                End If
            End If

            Return Entity
        Catch ex As Exception
            Console.WriteLine(String.Format("DAO GET ENTITY ERROR: {0}", ex.Message))
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds an entity from one row. Id, TreeCfgId and Order keep the entity's own defaults when
    ''' the column is DBNull. The text columns go through ToString, which turns DBNull into an empty
    ''' string, and are then trimmed. Every column named here must exist in the row, or indexing it
    ''' throws.
    ''' </summary>
    Public Shared Function GetEntityObject(Row As System.Data.DataRow) As CLS_BookTreeStructFieldInfo

        Try
            Dim Entity As New CLS_BookTreeStructFieldInfo
            If Row IsNot Nothing Then
                With Entity
                    If Not IsDBNull(Row("Id")) Then
                        .Id = Row("Id")
                    End If

                    If Not IsDBNull(Row("TreeCfgId")) Then
                        .TreeCfgId = Row("TreeCfgId")
                    End If

                    .FieldName = Row("FieldName").ToString.Trim
                    .FieldDescription = Row("FieldDescription").ToString.Trim
                    If Not IsDBNull(Row("Order")) Then
                        .Order = Row("Order")
                    End If

                End With
            Else
                ' A Nothing row is not mapped to an empty entity; this throws, and the catch below
                ' logs the error and throws it again.
                Throw New Exception("Minetra.Core.eBOOK.DataLayer.InternalBooks.cls_BookTreeStructFieldsDAO.GetEntityObject --> SystemLayer Error")
            End If
            Return Entity
        Catch ex As Exception
            Console.WriteLine(String.Format("DAO GET ENTITY ERROR: {0}", ex.Message))
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Id is not sent, so the key of the new row comes from InsertinBook, whose result is returned
    ''' unchanged. Each value is converted to a string and tagged Numero or Texto so the helper can
    ''' tell numbers from text.
    ''' </summary>
    Public Shared Function Insert(FieldCfg As CLS_BookTreeStructFieldInfo) As Integer
        Try
            Dim lFileValues As New List(Of CLS_FieldValues)


            With FieldCfg
                lFileValues.Add(New CLS_FieldValues("TreeCfgId", CType(.TreeCfgId, String), ModEnums.FieldType.Numero))
                lFileValues.Add(New CLS_FieldValues("FieldName", CType(.FieldName, String), ModEnums.FieldType.Texto))
                lFileValues.Add(New CLS_FieldValues("FieldDescription", CType(.FieldDescription, String), ModEnums.FieldType.Texto))
                lFileValues.Add(New CLS_FieldValues("Order", CType(.Order, String), ModEnums.FieldType.Numero))

            End With

            Return eBOOK.Functions.InsertinBook(BookName, lFileValues, Nothing)
        Catch ex As Exception
            Console.WriteLine(String.Format("cls_BookTeeStructfields.Insert Error: {0}", ex.Message))
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Sends Id both as a column value and as the key of the row to update. On any failure it logs
    ''' and returns -1 instead of throwing, so callers must check the result.
    ''' </summary>
    Public Shared Function Update(FieldCfgInfo As CLS_BookTreeStructFieldInfo) As Long
        Try
            Dim lFileValues As New List(Of CLS_FieldValues)


            With FieldCfgInfo
                lFileValues.Add(New CLS_FieldValues("Id", CType(.Id, String), ModEnums.FieldType.Numero))
                lFileValues.Add(New CLS_FieldValues("TreeCfgId", CType(.TreeCfgId, String), ModEnums.FieldType.Numero))
                lFileValues.Add(New CLS_FieldValues("FieldName", CType(.FieldName, String), ModEnums.FieldType.Texto))
                lFileValues.Add(New CLS_FieldValues("FieldDescription", CType(.FieldDescription, String), ModEnums.FieldType.Texto))
                lFileValues.Add(New CLS_FieldValues("Order", CType(.Order, String), ModEnums.FieldType.Numero))

            End With

            Return eBOOK.Functions.UpdateinBook(BookName, lFileValues, Nothing, FieldCfgInfo.Id)
        Catch ex As Exception
            Console.WriteLine(String.Format("cls_BookTreeStructFields.Update Error: {0}", ex.Message))
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Query by example: each property that differs from a freshly built entity becomes one
    ''' condition, and the conditions are joined with AND_WHERE. For example, TreeCfgId 5 and
    ''' FieldName "Code" with everything else at defaults gives two conditions. Returns Nothing, not
    ''' an empty list, when no rows match.
    ''' </summary>
    Public Shared Function FindBy(FieldCfgInfo As CLS_BookTreeStructFieldInfo) As List(Of CLS_BookTreeStructFieldInfo)
        Try
            If FieldCfgInfo IsNot Nothing Then
                Dim table_name As String = eBOOK.Functions.GetHeaderTableName(BookName)
                Dim dTabla As System.Data.DataTable
                Dim lCfg As List(Of CLS_BookTreeStructFieldInfo) = Nothing

                If Not String.IsNullOrEmpty(table_name) Then
                    ' f supplies the default values that mean "not set", so a property whose value
                    ' equals its default can never be used as a filter.
                    Dim f As CLS_BookTreeStructFieldInfo = New CLS_BookTreeStructFieldInfo
                    Dim sSelectWhereStatement As New System.Text.StringBuilder

                    With FieldCfgInfo
                        If .TreeCfgId <> f.TreeCfgId Then
                            If Not sSelectWhereStatement.ToString.Trim = String.Empty Then
                                sSelectWhereStatement.Append(eBOOK.Definitions.KEYS.AND_WHERE)
                            End If
                            sSelectWhereStatement.Append(String.Format(eBOOK.Definitions.LIKE_STATEMENT, "TreeCfgId", .TreeCfgId))
                        End If

                        ' Text filters are compared after trimming and upper-casing, so a value
                        ' that differs from the default only in case or surrounding spaces adds no
                        ' condition. Trim is called on both values, so neither may be Nothing.
                        If Not (.FieldName.Trim.ToUpper = f.FieldName.Trim.ToUpper) Then
                            If Not sSelectWhereStatement.ToString.Trim = String.Empty Then
                                sSelectWhereStatement.Append(eBOOK.Definitions.KEYS.AND_WHERE)
                            End If
                            ' Single quotes are doubled before the value goes into the quoted LIKE
                            ' template. The numeric filters need no escaping.
                            sSelectWhereStatement.Append(String.Format(eBOOK.Definitions.UPPER_LIKE_STATEMENT, "FieldName", .FieldName.Replace("'", "''")))
                        End If

                        If Not (.FieldDescription.Trim.ToUpper = f.FieldDescription.Trim.ToUpper) Then
                            If Not sSelectWhereStatement.ToString.Trim = String.Empty Then
                                sSelectWhereStatement.Append(eBOOK.Definitions.KEYS.AND_WHERE)
                            End If
                            sSelectWhereStatement.Append(String.Format(eBOOK.Definitions.UPPER_LIKE_STATEMENT, "FieldDescription", .FieldDescription.Replace("'", "''")))
                        End If
                        If .Id <> f.Id Then
                            If Not sSelectWhereStatement.ToString.Trim = String.Empty Then
                                sSelectWhereStatement.Append(eBOOK.Definitions.KEYS.AND_WHERE)
                            End If
                            sSelectWhereStatement.Append(String.Format(eBOOK.Definitions.LIKE_STATEMENT, "Id", .Id))
                        End If

                        If .Order <> f.Order Then
                            If Not sSelectWhereStatement.ToString.Trim = String.Empty Then
                                sSelectWhereStatement.Append(eBOOK.Definitions.KEYS.AND_WHERE)
                            End If
                            sSelectWhereStatement.Append(String.Format(eBOOK.Definitions.LIKE_STATEMENT, "Order", .Order))
                        End If

                    End With

                    ' A joining AND_WHERE is added only when at least one filter was written, so
                    ' the SQL_DISTINCT fragment always ends the clause. With no filters at all,
                    ' the WHERE holds only that fragment and is never empty.
                    If Not sSelectWhereStatement.ToString.Trim = String.Empty Then
                        sSelectWhereStatement.Append(eBOOK.Definitions.KEYS.AND_WHERE)
                    End If

                    sSelectWhereStatement.Append(String.Format(eBOOK.Definitions.SQL_DISTINCT, "Id"))

                    ' Order is wrapped in brackets because ORDER is an SQL keyword; results come
                    ' back sorted by that column.
                    dTabla = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(
                   String.Format("SELECT * FROM {0} WHERE {1} ORDER BY [{2}]", table_name, sSelectWhereStatement.ToString, "Order"),
                   LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                    If dTabla IsNot Nothing Then
                        If dTabla.Rows.Count > 0 Then
                            lCfg = New List(Of CLS_BookTreeStructFieldInfo)
                            For Each r As System.Data.DataRow In dTabla.Rows
                                lCfg.Add(GetEntityObject(r))
                            Next
                        End If
                    End If

                    Return lCfg
                Else
                    ' Both this error and the one for a Nothing argument go through the catch
                    ' below, which wraps the message in a new exception that has only the text.
                    Throw New Exception(String.Format("Error: cls_booktreestructfields.FindBy --> Error en {0}, No existen tablas creadas para Bookname solicitado.", BookName))
                End If
            Else
                Throw New Exception("Error: cls_booktreestructfields.FindBy --> No se puede encontrar con EntityObject Nulo")
            End If
        Catch ex As Exception
            Dim mErr As String = String.Format("eBOOK.DataLayer.InternalBooks.cls_BookTreeStructFields.FindBy --> System Error: {0}", ex.Message)
            Console.WriteLine(mErr)
            Throw New Exception(mErr)
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row whose TreeCfgId matches. It returns True whether zero or many rows were
    ''' removed, because the ExecuteScalar result is ignored.
    ''' </summary>
    Public Shared Function ClearPreviousFields(TreeCfgId As Integer) As Boolean
        Try
            Dim table_name As String = eBOOK.Functions.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(table_name) Then
                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(
                    String.Format("DELETE FROM {0} WHERE {1}={2}",
                                  table_name,
                                  "TreeCfgId",
                                  TreeCfgId),
                    LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                Return True
            Else
                ' A book with no resolvable table is an error here, not a silent no-op; the catch
                ' below adds the UNHANDLED ERROR prefix before throwing again.
                Throw New Exception(String.Format("Error BD: No existen tablas definidas para {0}", BookName))
            End If
        Catch ex As Exception
            Dim mErr As String = String.Format("UNHANDLED ERROR: {0}", ex.Message)
            Console.WriteLine(mErr)
            Throw New Exception(mErr)
        End Try
    End Function
End Class
End Namespace
#End Region
