Imports System.Text
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBOOK.DataLayer.DefaultBooks
    ''' <summary>
    ''' Reads and writes product category rows. Each query first gets its table name from
    ''' CLS_MAESTRA.GetHeaderTableName: either from the book name "eProductCategory" or, in Delete
    ''' and the multibook overloads, from a numeric book id.
    ''' </summary>
    Public Class CLS_ProductCategoryDAO
        ''' <summary>
        ''' The methods below pass the literal "eProductCategory" instead of this constant, so
        ''' editing the constant does not change which book they use.
        ''' </summary>
        Public Const BookName As String = "eProductCategory"


        ''' <summary>
        ''' ConnectionString is filled only when the global CONFIG exists and its
        ''' SystemConnectionString is non-empty. Otherwise it stays Nothing until the caller sets
        ''' it.
        ''' </summary>
        Public Sub New()
            If Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End Sub

        ''' <summary>
        ''' Every query here uses this value except FindBy, which reads the global
        ''' SystemConnectionString directly.
        ''' </summary>
        Public Property ConnectionString As String


        ''' <summary>
        ''' Loads one category by CategoryId. It returns Nothing when the table name is blank, when
        ''' no table comes back, or when no row matches. Only the first returned row is mapped, so
        ''' Id 5 yields "Select * From &lt;table&gt; Where CategoryId=5" and row 0 of that result.
        ''' </summary>
        Public Overridable Function GetEntityObject(Id As Integer) _
       As eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo
            Dim entity As eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo = Nothing
            Try
                Dim tableDatos As String
                Dim table As DataTable
                tableDatos = (New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName("eProductCategory")
                ' A whitespace-only table name counts as missing, so the method skips the query
                ' and returns Nothing instead of failing.
                If tableDatos IsNot Nothing AndAlso tableDatos.Trim() <> String.Empty Then
                    table =
                        SqlHelper.ExecuteDatatable(
                            String.Format("Select * From {0} Where {1}={2}", tableDatos, "CategoryId", Id),
                            Me.ConnectionString)
                    If table IsNot Nothing Then
                        If table.Rows.Count > 0 Then
                            ' Mapping goes through the Protected Overridable DataRow overload, so
                            ' a subclass that overrides the mapping also changes what this lookup
                            ' returns.
                            entity = GetEntityObject(table.Rows(0))
                        End If
                    End If
                End If
            Catch ex As Exception
                Console.WriteLine("eProductCategoryDAO->GetEntityObject: " & ex.Message)
                Throw ex
            End Try
            Return entity
        End Function

        ''' <summary>
        ''' Turns one result row into an entity. Text columns go through ToString and Trim, so a
        ''' DBNull Code, Description or Nombre becomes an empty string. A DBNull CategoryId or
        ''' ParentCategoryId leaves Id or ParentId at the entity's default. A missing column raises
        ''' an exception, which is rewrapped below.
        ''' </summary>
        Protected Overridable Function GetEntityObject(Row As DataRow) _
       As eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo
            Try
                If Row IsNot Nothing Then
                    Dim item As New eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo
                    With item
                        ' CType expects an integral value here; a column type that cannot convert
                        ' to Integer throws and is rewrapped by the handler.
                        If Not IsDBNull(Row("CategoryId")) Then .Id = CType(Row("CategoryId"), Integer)
                        .Code = Row("Code").ToString.Trim
                        .Description = Row("Description").ToString.Trim
                        .Name = Row("Nombre").ToString.Trim
                        If Not IsDBNull(Row("ParentCategoryId")) Then
                            .ParentId = CType(Row("ParentCategoryId"), Integer)
                        End If
                        If Not IsDBNull(Row("Activo")) Then
                            ' The late-bound comparison sets IsActive only when Activo equals 1. A
                            ' value of 0, 2 or anything else leaves the default untouched, which
                            ' mirrors the 1/0 encoding used by Insert and Update.
                            If Row("Activo") = 1 Then .IsActive = True
                        End If

                    End With
                    Return item
                End If
                ' Reached only when Row is Nothing. The handler below catches this and adds the
                ' prefix again, so the final message reads "eProductCategoryDAO.GetEntityObject:
                ' eProductCategoryDAO.GetEntityObject: Row is Nothing".
                Throw New Exception("eProductCategoryDAO.GetEntityObject: Row is Nothing")
            Catch ex As Exception
                Dim Message As String = "eProductCategoryDAO.GetEntityObject: " & ex.Message
                Console.WriteLine(Message)
                ' The new exception carries only the text. The original exception type and its
                ' stack are not attached as an inner exception.
                Throw New Exception(Message)
            End Try
        End Function


        ''' <summary>
        ''' Adds one category through InsertinBook, keyed by the book name, and returns that call's
        ''' Integer result unchanged. CategoryId is not in the field list, so no Id value from the
        ''' entity is sent. A Nothing argument throws directly, without the logging and rewrapping
        ''' that Update does.
        ''' </summary>
        Public Function Insert(ProductCategoryInfo As eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo) _
         As Integer
            If ProductCategoryInfo IsNot Nothing Then

                Dim FieldsValues As New List(Of CLS_FieldValues)
                With ProductCategoryInfo
                    ' Code is tagged Clave, the text columns Texto and the numeric ones Numero;
                    ' InsertinBook receives each tag with its column name and value.
                    FieldsValues.Add(New CLS_FieldValues("Code", .Code, ModEnums.FieldType.Clave))
                    FieldsValues.Add(New CLS_FieldValues("Description", .Description, ModEnums.FieldType.Texto))
                    FieldsValues.Add(New CLS_FieldValues("Nombre", .Name, ModEnums.FieldType.Texto))
                    FieldsValues.Add(New CLS_FieldValues("ParentCategoryId", .ParentId, ModEnums.FieldType.Numero))
                    ' IsActive is stored as 1 or 0, the same encoding GetEntityObject reads back,
                    ' where only 1 becomes True.
                    FieldsValues.Add(New CLS_FieldValues("Activo", IIf(.IsActive = True, 1, 0), ModEnums.FieldType.Numero))

                End With
                Return InsertinBook("eProductCategory", FieldsValues, Nothing, ConnectionString)
            Else
                Throw New Exception("eProductCategoryDAO.Insert: ProductCategoryInfo is Nothing")
            End If
        End Function
        ''' <summary>
        ''' Saves an existing category. CategoryId is sent both inside the field list and as the
        ''' separate id argument to UpdateinBook. Any failure, including a Nothing argument, is
        ''' logged to the console and rethrown as a new exception prefixed
        ''' "eProductCategoryDAO.Update: ".
        ''' </summary>
        Public Function Update(ProductCategoryInfo As eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo) _
         As Integer
            Try
                If ProductCategoryInfo IsNot Nothing Then
                    Dim FieldsValues As New List(Of CLS_FieldValues)
                    With ProductCategoryInfo
                        FieldsValues.Add(New CLS_FieldValues("CategoryId", .Id, ModEnums.FieldType.Numero))
                        FieldsValues.Add(New CLS_FieldValues("Code", .Code, ModEnums.FieldType.Clave))
                        FieldsValues.Add(New CLS_FieldValues("Description", .Description, ModEnums.FieldType.Texto))
                        FieldsValues.Add(New CLS_FieldValues("Nombre", .Name, ModEnums.FieldType.Texto))
                        FieldsValues.Add(New CLS_FieldValues("ParentCategoryId", .ParentId, ModEnums.FieldType.Numero))
                        FieldsValues.Add(New CLS_FieldValues("Activo", IIf(.IsActive = True, 1, 0), ModEnums.FieldType.Numero))

                    End With
                    Return _
                     UpdateinBook("eProductCategory", FieldsValues, Nothing, ProductCategoryInfo.Id,
                                  ConnectionString)
                Else
                    Throw New Exception("eProductCategoryDAO.Insert: ProductCategoryInfo is Nothing")
                End If
            Catch ex As Exception
                Dim Message As String = String.Format("eProductCategoryDAO.Update: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try
        End Function

        ''' <summary>
        ''' Deletes by CategoryId from the table resolved for BookId and returns the affected row
        ''' count: for example 1 when one row matched and 0 when none did. When the table name is
        ''' blank, no statement runs and the function ends without a Return, giving Integer's
        ''' default 0.
        ''' </summary>
        Public Function Delete(BookId As Integer, CategoryId As Integer) As Integer
            Try
                Dim tableName As String
                Dim ct As Integer
                tableName = (New CLS_MAESTRA() With {.ConnectionString = ConnectionString}).GetHeaderTableName(BookId)
                If tableName IsNot Nothing AndAlso tableName.Trim() <> String.Empty Then

                    ct =
                        CType(
                            SqlHelper.ExecuteScalar(
                                String.Format(
                                    "DELETE FROM {0} where CategoryId={1}; SELECT @@ROWCOUNT",
                                    tableName, CategoryId), ConnectionString), Integer)
                    Return ct
                End If
            Catch ex As Exception
                Dim Message As String = ex.Message
                Console.WriteLine(Message)
                Throw New Exception(String.Format("eProductCategoryDAO->Delete:{0}", Message))

            End Try
        End Function

        '              TABLA DE AYUDAS
        Public Function FindBy(Category As eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo) _
                  As List(Of eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo)
            ' Result stays Nothing when Category is Nothing or no row matches, so callers get
            ' either Nothing or a non-empty list, never an empty list.
            Dim Result As List(Of eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo) = Nothing
            Try
                If Category IsNot Nothing Then
                    Dim tableDatos As String
                    tableDatos = (New CLS_MAESTRA() With {.ConnectionString = ConnectionString}).GetHeaderTableName(
                        "eProductCategory")
                    If String.IsNullOrEmpty(tableDatos) = False Then
                        ' A freshly built entity supplies the default values. Each property of
                        ' Category that still equals its default is skipped, so only changed
                        ' fields become filters. For example, Code "A1" and Name "Tools" with
                        ' everything else default give "Code='A1' AND Nombre='Tools'".
                        Dim cat As New eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo()

                        Dim sb As New StringBuilder
                        With Category
                            ' The comparison ignores case, so a Code that differs from the default
                            ' only in letter case counts as unset and adds no filter.
                            If String.Compare(.Code, cat.Code, True) = 0 Then
                            Else
                                ' " AND " is added only after an earlier condition, so the first
                                ' condition never starts with a connector.
                                If sb.ToString.Trim() <> String.Empty Then
                                    sb.Append(" AND ")
                                End If
                                ' Single quotes are doubled before the value is quoted, so O'Brien
                                ' is written as 'O''Brien'.
                                sb.AppendFormat("{0}='{1}'", "Code", Replace(.Code, "'", "''"))
                            End If

                            If String.Compare(.Description, cat.Description, True) = 0 Then
                            Else
                                If sb.ToString.Trim() <> String.Empty Then
                                    sb.Append(" AND ")
                                End If
                                sb.AppendFormat("{0}='{1}'", "Description", Replace(.Description, "'", "''"))
                            End If

                            ' Numeric fields are compared with the default entity too, so you
                            ' cannot filter for an Id or ParentId equal to its default value.
                            If .Id = cat.Id Then
                            Else
                                If sb.ToString.Trim() <> String.Empty Then
                                    sb.Append(" AND ")
                                End If
                                sb.AppendFormat("{0}={1}", "CategoryId", .Id)
                            End If

                            If String.Compare(.Name, cat.Name, True) = 0 Then
                            Else
                                If sb.ToString.Trim() <> String.Empty Then
                                    sb.Append(" AND ")
                                End If
                                sb.AppendFormat("{0}='{1}'", "Nombre", Replace(.Name, "'", "''"))
                            End If

                            If .ParentId = cat.ParentId Then
                            Else
                                If sb.ToString.Trim() <> String.Empty Then
                                    sb.Append(" AND ")
                                End If
                                sb.AppendFormat("{0}={1}", "ParentCategoryId", .ParentId)
                            End If
                        End With

                        ' When no field differs from its default, the fixed condition
                        ' ParentCategoryId=-999 keeps the WHERE clause from being empty.
                        If sb.ToString.Trim() = String.Empty Then
                            sb.Append("ParentCategoryId=-999")
                        Else
                            sb.Append("")
                        End If
                        ' Results are sorted by the Nombre column.
                        Dim data As DataTable = SqlHelper.ExecuteDatatable(
                            String.Format("Select * From {0} Where {1} Order By {2}", tableDatos, sb.ToString,
                                          "Nombre"),
                            Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                        If data IsNot Nothing AndAlso data.Rows.Count > 0 Then
                            Dim List As New List(Of eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo)
                            For Each row As DataRow In data.Rows
                                ' Rows whose CategoryId is DBNull are left out of the list.
                                If IsDBNull(row("CategoryId")) = False Then
                                    List.Add(GetEntityObject(row))
                                End If
                            Next
                            Result = List
                        End If
                    Else
                        ' A blank table name raises here; the surrounding handler rethrows it to
                        ' the caller unchanged.
                        Throw New Exception("eProductCategoryDAO.FindBy: Empty table datos")
                    End If
                End If
            Catch ex As Exception
                Throw ex
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns every row of the category table with no filter and no ORDER BY. Only
        ''' placeholders {0} and {2} appear in the format string, so the query is "Select Nombre as
        ''' Value, CategoryId From &lt;table&gt;".
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Try
                Dim result As DataTable = Nothing
                Dim tableDatos As String
                tableDatos = (New CLS_MAESTRA() With {.ConnectionString = ConnectionString}).GetHeaderTableName(
                    "eProductCategory")
                If String.IsNullOrEmpty(tableDatos) = False Then
                    Dim table As DataTable =
                            SqlHelper.ExecuteDatatable(
                                String.Format("Select {0} as Value, CategoryId From {2}", "Nombre", "ParentCategoryId", tableDatos), ConnectionString)
                    result = table

                Else
                    ' This exception is caught by the handler below, so the caller sees the
                    ' "eProductCategoryDAO.GetSimpleHelpTable: " prefix twice.
                    Throw New Exception("eProductCategoryDAO.GetSimpleHelpTable: Empty table datos")
                End If
                Return result
            Catch ex As Exception
                Dim Message As String = "eProductCategoryDAO.GetSimpleHelpTable: " & ex.Message
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try
        End Function

        'MULTIBOOK
        Public Function Insert(BookId As Integer, ProductCategoryInfo As eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo) As Integer
            ' Multibook version of Insert: it builds the same field list and encodes Activo the
            ' same way, but passes BookId to InsertinBook in place of the book name.
            If ProductCategoryInfo IsNot Nothing Then
                Dim FieldsValues As New List(Of CLS_FieldValues)
                With ProductCategoryInfo
                    FieldsValues.Add(New CLS_FieldValues("Code", .Code, ModEnums.FieldType.Clave))
                    FieldsValues.Add(New CLS_FieldValues("Description", .Description, ModEnums.FieldType.Texto))
                    FieldsValues.Add(New CLS_FieldValues("Nombre", .Name, ModEnums.FieldType.Texto))
                    FieldsValues.Add(New CLS_FieldValues("ParentCategoryId", .ParentId, ModEnums.FieldType.Numero))
                    FieldsValues.Add(New CLS_FieldValues("Activo", IIf(.IsActive = True, 1, 0), ModEnums.FieldType.Numero))

                End With
                Return InsertinBook(BookId, FieldsValues, Nothing, ConnectionString)
            Else
                Throw New Exception("eProductCategoryDAO.Insert: ProductCategoryInfo is Nothing")
            End If
        End Function

        ''' <summary>
        ''' Multibook version of Update: it uses the same field list, logging and rewrapping, but
        ''' identifies the book by BookId and still passes ProductCategoryInfo.Id as the row to
        ''' change.
        ''' </summary>
        Public Function Update(BookId As Integer, ProductCategoryInfo As eBook.EntityObjects.DefaultBooks.CLS_ProductCategoryInfo) As Integer
            Try
                If ProductCategoryInfo IsNot Nothing Then
                    Dim FieldsValues As New List(Of CLS_FieldValues)
                    With ProductCategoryInfo
                        ' CategoryId goes into the field list here as well as into the id argument
                        ' of UpdateinBook below, just as in the single-book Update.
                        FieldsValues.Add(New CLS_FieldValues("CategoryId", .Id, ModEnums.FieldType.Numero))
                        FieldsValues.Add(New CLS_FieldValues("Code", .Code, ModEnums.FieldType.Clave))
                        FieldsValues.Add(New CLS_FieldValues("Description", .Description, ModEnums.FieldType.Texto))
                        FieldsValues.Add(New CLS_FieldValues("Nombre", .Name, ModEnums.FieldType.Texto))
                        FieldsValues.Add(New CLS_FieldValues("ParentCategoryId", .ParentId, ModEnums.FieldType.Numero))
                        FieldsValues.Add(New CLS_FieldValues("Activo", IIf(.IsActive = True, 1, 0), ModEnums.FieldType.Numero))

                    End With
                    Return _
                         UpdateinBook(BookId, FieldsValues, Nothing, ProductCategoryInfo.Id,
                                      ConnectionString)
                Else
                    Throw New Exception("eProductCategoryDAO.Insert: ProductCategoryInfo is Nothing")
                End If
            Catch ex As Exception
                Dim Message As String = String.Format("eProductCategoryDAO.Update: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try
        End Function
    End Class
End Namespace
