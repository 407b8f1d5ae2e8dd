' Maps rows of the table behind the book named by BookName to CLS_ClientSubsetInfo objects, and
' writes those objects back through the eBOOK layer. Reads resolve the physical table name with
' GetHeaderTableName and build SQL text. That text runs on SystemConnectionString through
' SQLDisconectedSchema.ExecuteDatatable. Writes instead hand field/value pairs to InsertinBook or
' UpdateinBook. Every row read into an object passes through the DataRow overload of
' GetEntityObject, which maps Campo1, Campo2 and Campo3 to Nombre, Descripcion and Sentencia. No
' state is kept between calls, and every method catches any exception, prints a prefixed message
' to the console and throws a new Exception carrying only that text.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.CRM.EntityObjects

Namespace CRM.DataLayer
    Public Class CLS_ClientSubsetDAL
        ''' <summary>
        ''' The eBOOK functions take this name and resolve it to the header table, or insert and
        ''' update rows in it.
        ''' </summary>
        Public Const BookName As String = "iCRM_ClientSubset"

        ''' <summary>
        ''' Returns Nothing when the query yields no row. Because Id is an Integer, it is formatted
        ''' straight into the text; Id 5 gives "Select * from &lt;table&gt; Where Id = 5".
        ''' </summary>
        Public Shared Function GetEntityObject(ByVal Id As Integer) As CLS_ClientSubsetInfo
            Dim Table As DataTable = Nothing
            Dim MyEntityObject As CLS_ClientSubsetInfo = Nothing

            Try
                Dim TableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(TableName) Then
                    Table = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("Select * from {0} Where Id = {1}", TableName, Id), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Else
                    ' This throw is caught below, so the caller sees "Entity Layer Exception: No
                    ' se ha definido el libro: iCRM_ClientSubset".
                    Throw New Exception(String.Format("No se ha definido el libro: {0}", BookName))
                End If

                If Not Table Is Nothing AndAlso Table.Rows.Count > 0 Then
                    ' Only the first returned row is mapped, whatever the row count.
                    MyEntityObject = GetEntityObject(Table.Rows.Item(0))
                End If
            Catch ex As Exception
                Dim Message As String = String.Format("Entity Layer Exception: {0}", ex.Message)
                Console.WriteLine(Message)
                ' The new exception holds only the message text, not the caught exception as its
                ' inner exception, so the original type and stack trace are not passed on.
                Throw New Exception(Message)
            End Try

            Return MyEntityObject
        End Function

        ''' <summary>
        ''' Needs the columns Id, Campo1, Campo2 and Campo3 in the row; a missing column raises an
        ''' error that is rewrapped with the "DataLayer Exception" prefix.
        ''' </summary>
        Public Shared Function GetEntityObject(Row As DataRow) As CLS_ClientSubsetInfo
            Try
                If Row Is Nothing Then
                    Throw New Exception("Register null")
                Else
                    Dim EntityObject As New CLS_ClientSubsetInfo()

                    With EntityObject
                        ' Id is checked for DBNull because the cast would fail on it, leaving the
                        ' object's own default in place; the text columns need no check since
                        ' DBNull.Value.ToString() returns an empty string.
                        If Not IsDBNull(Row("Id")) Then .Id = CType(Row("Id"), Integer)
                        .Nombre = Row("Campo1").ToString().Trim()
                        .Descripcion = Row("Campo2").ToString().Trim
                        .Sentencia = Row("Campo3").ToString().Trim
                    End With

                    Return EntityObject
                End If
            Catch ex As Exception
                Dim Message As String = String.Format("DataLayer Exception: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Only the three text fields are sent; Id is not, and the value InsertinBook returns is
        ''' passed back unchanged. A Nothing argument ends as "DataLayer Exception: Register null".
        ''' </summary>
        Public Shared Function Insert(ByVal ViewConfig As CLS_ClientSubsetInfo) As Integer
            Try
                If Not ViewConfig Is Nothing Then
                    With ViewConfig
                        Dim DataPairs As New List(Of Common.DataLayer.CLS_FieldValues)

                        DataPairs.Add(New Common.DataLayer.CLS_FieldValues("Campo1", .Nombre, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        DataPairs.Add(New Common.DataLayer.CLS_FieldValues("Campo2", .Descripcion, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        DataPairs.Add(New Common.DataLayer.CLS_FieldValues("Campo3", .Sentencia, eBOOK.DataLayer.ModEnums.FieldType.Texto))

                        Dim Id As Integer = eBOOK.DataLayer.Functions.InsertinBook(BookName, DataPairs, Nothing)

                        Return Id

                    End With
                Else
                    Throw New Exception("Register null")
                End If
            Catch ex As Exception
                Dim Message As String = String.Format("DataLayer Exception: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try

            Return 0

        End Function

        ''' <summary>
        ''' Id goes both into the pairs as a number and as the separate key argument to
        ''' UpdateinBook; the text fields are sent as in Insert.
        ''' </summary>
        Public Shared Function Update(ByVal ViewConfig As CLS_ClientSubsetInfo) As Integer
            Try
                If Not ViewConfig Is Nothing Then
                    With ViewConfig

                        Dim DataPairs As New List(Of Common.DataLayer.CLS_FieldValues)
                        DataPairs.Add(New Common.DataLayer.CLS_FieldValues("Id", .Id, eBOOK.DataLayer.ModEnums.FieldType.Numero))
                        DataPairs.Add(New Common.DataLayer.CLS_FieldValues("Campo1", .Nombre, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        DataPairs.Add(New Common.DataLayer.CLS_FieldValues("Campo2", .Descripcion, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                        DataPairs.Add(New Common.DataLayer.CLS_FieldValues("Campo3", .Sentencia, eBOOK.DataLayer.ModEnums.FieldType.Texto))

                        Dim Id As Integer = eBOOK.DataLayer.Functions.UpdateinBook(BookName, DataPairs, Nothing, .Id)

                        Return Id

                    End With
                Else
                    Throw New Exception("Register null")
                End If
            Catch ex As Exception
                Dim Message As String = String.Format("DataLayer Exception: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try

            Return 0

        End Function

        ''' <summary>
        ''' Builds a filter from the fields that differ from a freshly constructed
        ''' CLS_ClientSubsetInfo, so a field left at its default is not filtered on. Returns
        ''' Nothing, not an empty list, when no row matches.
        ''' </summary>
        Public Shared Function FindBy(ByVal ViewConfig As CLS_ClientSubsetInfo) As List(Of CLS_ClientSubsetInfo)
            Dim MyEntityList As List(Of CLS_ClientSubsetInfo) = Nothing


            Try
                If Not ViewConfig Is Nothing Then
                    Dim Table As DataTable = Nothing
                    Dim TableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)

                    If Not String.IsNullOrEmpty(TableName) Then
                        Dim DefaultValues As New CLS_ClientSubsetInfo
                        Dim oSb As New StringBuilder

                        With ViewConfig
                            ' Example: if the defaults differ from these values, Id 7 and Nombre
                            ' "Norte" with other fields at their defaults give "(Id = 7) AND
                            ' (Campo1 = 'Norte') AND (eBookStatus < 4)".
                            If .Id <> DefaultValues.Id Then
                                ' " AND " is added only after a condition is already in the
                                ' builder, so the first condition has no leading joiner.
                                If Not String.IsNullOrEmpty(oSb.ToString.Trim) Then oSb.Append(" AND ")
                                oSb.Append(String.Format("({0} = {1})", "Id", .Id))
                            End If

                            ' The default test ignores case and surrounding spaces, but the SQL
                            ' uses the untrimmed value as passed through sqlEscape, so the match
                            ' in the database is on the exact text.
                            If .Nombre.Trim.ToUpper <> DefaultValues.Nombre.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(oSb.ToString.Trim) Then oSb.Append(" AND ")
                                oSb.Append(String.Format("({0} = '{1}')", "Campo1", LORVAVEX.PROCNASA.Funciones.sqlEscape(.Nombre)))
                            End If

                            If .Descripcion.Trim.ToUpper <> DefaultValues.Descripcion.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(oSb.ToString.Trim) Then oSb.Append(" AND ")
                                oSb.Append(String.Format("({0} = '{1}')", "Campo2", LORVAVEX.PROCNASA.Funciones.sqlEscape(.Descripcion)))
                            End If

                            If .Sentencia.Trim.ToUpper <> DefaultValues.Sentencia.Trim.ToUpper Then
                                If Not String.IsNullOrEmpty(oSb.ToString.Trim) Then oSb.Append(" AND ")
                                oSb.Append(String.Format("({0} = '{1}')", "Campo3", LORVAVEX.PROCNASA.Funciones.sqlEscape(.Sentencia)))
                            End If

                        End With

                        ' Joins the status condition to any field conditions collected above.
                        If Not String.IsNullOrEmpty(oSb.ToString()) Then
                            oSb.Append(" AND ")
                        End If

                        ' Always appended, so the WHERE clause is never empty and an all-default
                        ' ViewConfig still returns only rows with eBookStatus below 4.
                        oSb.Append("(eBookStatus < 4)")

                        ' Rows come back ordered by Id, and the list keeps that order.
                        Table = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("Select * from {0} Where {1} Order By {2}", TableName, oSb.ToString(), "Id"), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                        If Not Table Is Nothing AndAlso Table.Rows.Count > 0 Then
                            MyEntityList = New List(Of CLS_ClientSubsetInfo)

                            For Each Row As DataRow In Table.Rows
                                MyEntityList.Add(GetEntityObject(Row))
                            Next
                        End If
                    End If
                Else
                    Throw New Exception("Register null")
                End If

            Catch ex As Exception
                Dim Message As String = String.Format("DataLayer Exception: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try

            Return MyEntityList

        End Function

        ''' <summary>
        ''' Returns every column and every row of the book's table, with none of FindBy's
        ''' eBookStatus filtering, and hands back the DataTable as is.
        ''' </summary>
        Public Shared Function GetSimpleReport() As DataTable
            Dim MyTable As DataTable = Nothing

            Try
                Dim TableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(TableName) Then
                    Dim Query As New StringBuilder()
                    Query.AppendLine(String.Format("SELECT * FROM {0} ", TableName))

                    MyTable = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(Query.ToString(), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                Else
                    Throw New Exception(String.Format("No se ha definido el libro: {0}", BookName))
                End If
            Catch ex As Exception
                Dim Message As String = String.Format("Entity Layer Exception: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try

            Return MyTable
        End Function

        ''' <summary>
        ''' Returns only Id and Campo1 for every row, again without a status filter.
        ''' </summary>
        Public Shared Function GetSimpleHelpTable() As DataTable
            Dim MyTable As DataTable = Nothing

            Try
                Dim TableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(TableName) Then
                    Dim Query As New StringBuilder()
                    Query.AppendLine(String.Format("SELECT {0}, {1} FROM {2} ", "Id", "Campo1", TableName))

                    MyTable = Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(Query.ToString(), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                Else
                    Throw New Exception(String.Format("No se ha definido el libro: {0}", BookName))
                End If
            Catch ex As Exception
                Dim Message As String = String.Format("Entity Layer Exception: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try

            Return MyTable
        End Function

        ''' <summary>
        ''' Unlike the other members this is an instance method, so a caller needs an object of this
        ''' class. It only builds SQL text and does not run it. If any of the three book table names
        ''' is empty, it returns an empty string instead of throwing.
        ''' </summary>
        Public Function GetDefaultViewQuery() As String
            Dim Sql As String = String.Empty

            Try
                Dim TableName As String = eBOOK.DataLayer.Functions.GetHeaderTableName("iADM_ClientType")
                Dim TableName2 As String = eBOOK.DataLayer.Functions.GetHeaderTableName("eGRD_BUS")
                Dim TableName3 As String = eBOOK.DataLayer.Functions.GetHeaderTableName("iADM_Client")
                If Not String.IsNullOrEmpty(TableName) AndAlso Not String.IsNullOrEmpty(TableName2) AndAlso Not String.IsNullOrEmpty(TableName3) Then

                    Dim MyQuery As New StringBuilder
                    ' With table names T1, T2 and T3 the text becomes "SELECT T2.Id as
                    ' BUS,T3.Campo6 as Cliente FROM T1 INNER JOIN T2 ON T2.Id = idClientType INNER
                    ' JOIN T3 ON T3.RNC_REC = RncPAT ORDER BY T2.Id ".
                    MyQuery.AppendFormat("SELECT {0} {1} {2},", TableName2 & ".Id", "as", "BUS")
                    MyQuery.AppendFormat("{0}.{1} as {2} ", TableName3, "Campo6", "Cliente")
                    MyQuery.AppendFormat("FROM {0} ", TableName)
                    ' idClientType and RncPAT are left unqualified, so the database resolves them
                    ' against whichever joined table has such a column.
                    MyQuery.AppendFormat("INNER JOIN {0} ON {0}.Id = {1} ", TableName2, "idClientType")
                    MyQuery.AppendFormat("INNER JOIN {0} ON {0}.RNC_REC = {1} ", TableName3, "RncPAT")
                    MyQuery.AppendFormat("ORDER BY {0}.{1} ", TableName2, "Id")

                    Sql = MyQuery.ToString()
                End If

            Catch ex As Exception
                Dim Message As String = String.Format("Entity Layer Exception: {0}", ex.Message)
                Console.WriteLine(Message)
                Throw New Exception(Message)
            End Try

            Return Sql
        End Function
    End Class
End Namespace
