' Reads and writes customer additional-info records stored in the book named by BookName, mapping
' table rows to CLS_CustomerAdditionalInfo objects and back. Every method first resolves the
' book's physical table through Functions.GetHeaderTableName, or hands the book name to
' Functions.InsertinBook or UpdateinBook. All row-to-object conversion goes through
' GetEntityObject(DataRow), which the Id lookup and FindBy both reuse. Each method catches any
' exception, writes a message to the console and rethrows a new exception carrying only that
' message, so nested calls stack their prefixes.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.CLS_Logging
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.CRM.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA

Namespace CRM.DataLayer

Public Class CLS_CustomerAdditionalDAL

    ''' <summary>
    ''' Book key shared by every method; table names are looked up from it, and the insert and
    ''' update helpers receive it directly.
    ''' </summary>
    Public Const BookName = "iCRM_AdditionalInfo"

#Region " SELECT "

    ''' <summary>
    ''' Returns Nothing when no row matches the Id, but throws when the book has no table.
    ''' </summary>
    Public Shared Function GetEntityObject(Id As Integer) As CLS_CustomerAdditionalInfo
        Dim ci As CLS_CustomerAdditionalInfo = Nothing
        Try
            Dim tabla = Functions.GetHeaderTableName(BookName)
            Dim dt As DataTable
            If Not String.IsNullOrEmpty(tabla) Then
                ' The integer Id is formatted straight into the WHERE clause, and the table name
                ' is bracketed.
                dt = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM [{0}] WHERE Id={1}", tabla, Id), [GLOBAL].CONFIG.SystemConnectionString)
            Else
                Throw New Exception(String.Format("No existe la tabla del libro [{0}]", BookName))
            End If
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Only the first row is mapped; any further rows with the same Id are ignored.
                Dim a = dt.Rows(0)
                ci = GetEntityObject(a)
            End If
        Catch ex As Exception
            ' Errors from the row overload arrive already wrapped, so the message nests. A DataRow
            ' failure X surfaces as "Error al Seleccionar un Objeto. Error: [Error al Seleccionar
            ' un Objeto. Error: [X].]."
            Dim message As String = String.Format("Error al Seleccionar un Objeto. Error: [{0}].", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
        Return ci
    End Function

    ''' <summary>
    ''' Builds one entity from a row, and a null row is turned into an exception rather than a
    ''' Nothing result.
    ''' </summary>
    Public Shared Function GetEntityObject(Row As DataRow) As CLS_CustomerAdditionalInfo
        Try
            If Row IsNot Nothing Then
                Dim cl As New CLS_CustomerAdditionalInfo
                With CType(cl, CLS_CustomerAdditionalInfo)
                    ' Numeric columns are copied only when not DBNull, so a null BookId, Id,
                    ' RelationType or ViewId keeps the default from the new instance.
                    If Not IsDBNull(Row("BookId")) Then .BookId = Row("BookId")
                    If Not IsDBNull(Row("Id")) Then .Id = Row("Id")
                    ' Text columns are not null-checked: DBNull.ToString gives an empty string, so
                    ' null text becomes "" after Trim.
                    .PageDescription = Row("PageDescription").ToString.Trim
                    .PageName = Row("PageName").ToString.Trim
                    .RelationFieldName = Row("RelationFieldName").ToString.Trim
                    If Not IsDBNull(Row("RelationType")) Then .RelationType = Row("RelationType")
                    If Not IsDBNull(Row("ViewId")) Then .ViewId = Row("ViewId")
                End With
                Return cl
            Else
                Throw New Exception("La fila de la tabla esta vacía")
            End If
        Catch ex As Exception
            Dim message As String = String.Format("Error al Seleccionar un Objeto. Error: [{0}].", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
        Return Nothing
    End Function


#End Region

#Region " INSERT "

    ''' <summary>
    ''' Sends every field except Id, and returns whatever Integer Functions.InsertinBook returns.
    ''' </summary>
    Public Shared Function Insert(Additional As CLS_CustomerAdditionalInfo) As Integer
        Try
            If Additional IsNot Nothing Then
                With Additional
                    Dim screen As New List(Of CLS_FieldValues)
                    ' Field types tell the book helper how to treat each value: Numero for the
                    ' numeric properties, Texto for the strings.
                    screen.Add(New CLS_FieldValues("BookId", .BookId, ModEnums.FieldType.Numero))
                    screen.Add(New CLS_FieldValues("PageDescription", .PageDescription, ModEnums.FieldType.Texto))
                    screen.Add(New CLS_FieldValues("PageName", .PageName, ModEnums.FieldType.Texto))
                    screen.Add(New CLS_FieldValues("RelationFieldName", .RelationFieldName, ModEnums.FieldType.Texto))
                    screen.Add(New CLS_FieldValues("RelationType", .RelationType, ModEnums.FieldType.Numero))
                    screen.Add(New CLS_FieldValues("ViewId", .ViewId, ModEnums.FieldType.Numero))

                    Return Functions.InsertinBook(BookName, screen, Nothing)

                End With
            Else
                Throw New Exception("Objeto Nulo")
            End If
        Catch ex As Exception
            Dim message As String = String.Format("Error al Insertar el Objeto. Error: [{0}].", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
        Return Nothing
    End Function

#End Region

#Region " UPDATE "

    ''' <summary>
    ''' Unlike Insert, the field list includes Id, and Id is also passed separately to
    ''' Functions.UpdateinBook to identify the target record.
    ''' </summary>
    Public Shared Function Update(Additional As CLS_CustomerAdditionalInfo) As Integer
        Try
            If Additional IsNot Nothing Then
                With Additional
                    Dim screen As New List(Of CLS_FieldValues)

                    screen.Add(New CLS_FieldValues("Id", .Id, ModEnums.FieldType.Numero))
                    screen.Add(New CLS_FieldValues("BookId", .BookId, ModEnums.FieldType.Numero))
                    screen.Add(New CLS_FieldValues("PageDescription", .PageDescription, ModEnums.FieldType.Texto))
                    screen.Add(New CLS_FieldValues("PageName", .PageName, ModEnums.FieldType.Texto))
                    screen.Add(New CLS_FieldValues("RelationFieldName", .RelationFieldName, ModEnums.FieldType.Texto))
                    screen.Add(New CLS_FieldValues("RelationType", .RelationType, ModEnums.FieldType.Numero))
                    screen.Add(New CLS_FieldValues("ViewId", .ViewId, ModEnums.FieldType.Numero))

                    Return Functions.UpdateinBook(BookName, screen, Nothing, .Id)

                End With
            Else
                Throw New Exception("Objeto Nulo")
            End If
        Catch ex As Exception
            Dim message As String = String.Format("Error al Actualizar el Objeto. Error: [{0}].", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
        Return Nothing
    End Function

#End Region

#Region " SEARCH "

    ''' <summary>
    ''' Builds a query-by-example filter: a property becomes a criterion only when it differs from
    ''' the value on a freshly constructed instance. A probe with BookId=3 and PageName "Notas" and
    ''' other properties left at their defaults yields "BookId=3 and PageName like 'Notas' and 1=1".
    ''' </summary>
    Public Shared Function FindBy(Additional As CLS_CustomerAdditionalInfo) As List(Of CLS_CustomerAdditionalInfo)
        Dim Search As List(Of CLS_CustomerAdditionalInfo) = Nothing
        Try
            If Additional IsNot Nothing Then

                Dim tabla = Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(tabla) Then
                    Dim dt As DataTable
                    ' aux supplies the default values that mean "not filtered", so a property set
                    ' to its default can never be searched for.
                    Dim aux As New CLS_CustomerAdditionalInfo
                    Dim SearchString As New Text.StringBuilder
                    With Additional

                        If Not .BookId = aux.BookId Then
                            ' Adds the " and " separator only after some earlier criterion has
                            ' been written.
                            If Not String.IsNullOrEmpty(SearchString.ToString.Trim) Then SearchString.Append(" and ")
                            SearchString.Append(String.Format("BookId={0}", .BookId))
                        End If

                        If Not .Id = aux.Id Then
                            If Not String.IsNullOrEmpty(SearchString.ToString.Trim) Then SearchString.Append(" and ")
                            SearchString.Append(String.Format("Id={0}", .Id))
                        End If

                        ' Text is compared with the default after Trim and ToUpper, so a value
                        ' that differs from the default only in case or surrounding spaces is not
                        ' filtered on. A value that does differ is escaped by
                        ' PROCNASA.Funciones.sqlEscape and matched with LIKE, so wildcards have to
                        ' be part of the value itself.
                        If .PageDescription.Trim.ToUpper <> aux.PageDescription.Trim.ToUpper Then
                            If Not String.IsNullOrEmpty(SearchString.ToString.Trim) Then SearchString.Append(" and ")
                            SearchString.Append(String.Format("PageDescription like '{0}'", PROCNASA.Funciones.sqlEscape(.PageDescription)))
                        End If

                        If .PageName.Trim.ToUpper <> aux.PageName.Trim.ToUpper Then
                            If Not String.IsNullOrEmpty(SearchString.ToString.Trim) Then SearchString.Append(" and ")
                            SearchString.Append(String.Format("PageName like '{0}'", PROCNASA.Funciones.sqlEscape(.PageName)))
                        End If

                        If .RelationFieldName.Trim.ToUpper <> aux.RelationFieldName.Trim.ToUpper Then
                            If Not String.IsNullOrEmpty(SearchString.ToString.Trim) Then SearchString.Append(" and ")
                            SearchString.Append(String.Format("RelationFieldName like '{0}'", PROCNASA.Funciones.sqlEscape(.RelationFieldName)))
                        End If

                        If Not .RelationType = aux.RelationType Then
                            If Not String.IsNullOrEmpty(SearchString.ToString.Trim) Then SearchString.Append(" and ")
                            SearchString.Append(String.Format("RelationType={0}", .RelationType))
                        End If
                    End With

                    ' The trailing 1=1 keeps the WHERE clause valid. With no criteria the clause
                    ' is just "1=1", and every row is returned, ordered by PageDescription.
                    If Not String.IsNullOrEmpty(SearchString.ToString) Then SearchString.Append(" and ")
                    SearchString.Append("1=1")

                    dt = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(
                        String.Format("SELECT * FROM [{0}] WHERE {1} ORDER BY PageDescription", tabla, SearchString.ToString, "PageDescription"),
                        [GLOBAL].CONFIG.SystemConnectionString
                        )

                    ' An empty result returns Nothing rather than an empty list, and so does a
                    ' missing table name, because no exception is raised on that branch.
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Search = New List(Of CLS_CustomerAdditionalInfo)
                        For Each a As DataRow In dt.Rows
                            Search.Add(GetEntityObject(a))
                        Next
                    End If
                End If
            Else
                Throw New Exception("Objeto Nulo")
            End If
        Catch ex As Exception
            Dim message As String = String.Format("Error al Buscar el Objeto. Error: [{0}].", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
        Return Search
    End Function

#End Region

#Region "Consulta Externa"

    ''' <summary>
    ''' Returns the raw table for an external listing, with Id renamed to Codigo.
    ''' </summary>
    Public Shared Function GetSimpleReport() As DataTable
        Try
            Dim tabla = Functions.GetHeaderTableName(BookName)
            Dim dt As DataTable
            If Not String.IsNullOrEmpty(tabla) Then

                Dim SQL As New System.Text.StringBuilder
                SQL.AppendLine("SELECT")
                SQL.AppendLine(String.Format("	Addi.{0} AS {1},", "Id", "Codigo"))
                SQL.AppendLine(String.Format("	Addi.{0}, Addi.{1},", "PageName", "PageDescription"))
                SQL.AppendLine(String.Format("	Addi.{0}, Addi.{1}", "RelationFieldName", "RelationType"))
                SQL.AppendLine(String.Format("FROM [{0}] AS Addi", tabla))
                ' Rows are ordered by BookId and then Id, even though BookId is not among the
                ' selected columns.
                SQL.AppendLine(String.Format("ORDER BY Addi.{0},", "BookId"))
                SQL.AppendLine(String.Format("	Addi.{0}", "Id"))

                dt = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(SQL.ToString, [GLOBAL].CONFIG.SystemConnectionString)

                Return dt

            Else
                ' A missing table throws here, and the catch block then rewraps it under the
                ' external-query message.
                Throw New Exception(String.Format("No existe la tabla del libro [{0}]", BookName))
            End If
        Catch ex As Exception
            Dim message As String = String.Format("Error al Obtener la vista de contacto para la consulta externa. Error: [{0}].", ex.Message)
            Console.WriteLine(message)
            Throw New Exception(message)
        End Try
        Return Nothing
    End Function

#End Region

End Class

End Namespace
