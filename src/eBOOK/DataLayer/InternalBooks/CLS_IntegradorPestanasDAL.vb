' Reads and writes the tab records of the book keyed by BookName. Queries first resolve the
' physical table name through CLS_MAESTRA.GetHeaderTableName, then run SQL through SqlHelper and
' map each DataRow with the DataRow overload of GetEntityObject. Insert and Update never name the
' table. Instead they pass a list of CLS_FieldValues to Functions.InsertinBook and
' Functions.UpdateinBook. Every method uses the shared ConnectionString, so a caller must set it
' when CONFIG does not supply one. Every public method catches any exception, prints a message
' prefixed with its own name to the console and throws a new Exception that carries only that
' text.
Imports System.Text
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace eBOOK.DataLayer.InternalBooks
    Public Class CLS_IntegradorPestanasDAL
        ''' <summary>
        ''' The same key is used to look up the header table and is also passed to InsertinBook and
        ''' UpdateinBook, so both paths reach the same book.
        ''' </summary>
        Public Const BookName As String = "iIntegradorPestanas"
        ''' <summary>
        ''' Stays Nothing unless the constructor or a caller assigns it, and every query and write
        ''' in the class uses it.
        ''' </summary>
        Private mConnectionString As String
        Public Property ConnectionString() As String
            Get
                Return mConnectionString
            End Get
            Set(ByVal value As String)
                mConnectionString = value
            End Set
        End Property
        ''' <summary>
        ''' The configured connection string is copied only when CONFIG exists and its
        ''' SystemConnectionString is non-empty. Otherwise ConnectionString keeps its previous
        ''' value, which is Nothing for a new instance.
        ''' </summary>
        Public Sub New()
            If CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                    ConnectionString = CONFIG.SystemConnectionString
                End If
            End If
        End Sub

        ''' <summary>
        ''' Looks up one record by its key column IDINTEGRADORCAMPOS and maps only the first
        ''' returned row. It returns Nothing when no row matches.
        ''' </summary>
        Public Function GetEntityObject(Id As Integer) As CLS_IntegradorPestanasInfo
            Dim Result As CLS_IntegradorPestanasInfo = Nothing

            Try
                Dim Table As String = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                ' This throw is caught by the method's own Catch, so the caller sees
                ' "GetEntityObject:No Existe Tabla para : iIntegradorPestanas".
                If String.IsNullOrEmpty(Table) Then Throw New Exception(String.Format("No Existe Tabla para : {0}", BookName))

                ' Id is an Integer, so formatting it straight into the statement can only produce
                ' a number, for example "WHERE IDINTEGRADORCAMPOS =7".
                Dim tabla As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE IDINTEGRADORCAMPOS ={1}", Table, Id), ConnectionString)
                If tabla IsNot Nothing AndAlso tabla.Rows.Count > 0 Then
                    ' Failures in the row overload are wrapped again here, so the message ends up
                    ' with the prefix twice, as in "GetEntityObject:GetEntityObject:prm Row esta
                    ' nulo".
                    Result = GetEntityObject(tabla.Rows(0))
                End If
            Catch ex As Exception
                ' Standard error path of this class: the text is logged to the console, then
                ' rethrown as a plain Exception with the method name in front of the original
                ' message.
                Dim message As String = String.Format("GetEntityObject:{0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Finds the tab key for a configuration id and an exact page name. It returns 0 when
        ''' nothing matches, and takes the first row when several match.
        ''' </summary>
        Public Function GetTabId_ByIntregadorIdAndTabName(idIntegrador As Integer, PageName As String) As Integer
            Dim Result As Integer = 0

            Try
                Dim Table As String = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                If String.IsNullOrEmpty(Table) Then Throw New Exception(String.Format("No Existe Tabla para : {0}", BookName))

                ' A Nothing PageName becomes an empty string, and single quotes are doubled so
                ' that O'Brien is sent as 'O''Brien'. Unlike FindBy, this is an equality test, not
                ' LIKE.
                Dim PestanasTable As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE IDCONFIGURACION ={1} AND NOMBREPAGINA ='{2}'", Table, idIntegrador, If(PageName, String.Empty).Replace("'", "''")), ConnectionString)
                If PestanasTable IsNot Nothing AndAlso PestanasTable.Rows.Count > 0 Then
                    ' The key is read as text, trimmed and converted with CInt. The early Return
                    ' gives the same value as the Return at the end of the method.
                    Result = CInt(PestanasTable.Rows(0)("IDINTEGRADORCAMPOS").ToString().Trim())
                    Return Result
                End If
            Catch ex As Exception
                Dim message As String = String.Format("GetTabId_ByIntregadorIdAndTabName:{0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Builds an entity from one row. Every column named below must exist in the row, or the
        ''' indexer throws and the error is wrapped. A Nothing row is reported as "prm Row esta
        ''' nulo".
        ''' </summary>
        Public Function GetEntityObject(Row As DataRow) As eBook.EntityObjects.InternalBooks.CLS_IntegradorPestanasInfo
            Try
                If Row IsNot Nothing Then
                    Dim result As New CLS_IntegradorPestanasInfo
                    With result
                        ' Numeric columns holding DBNull are skipped, so those properties keep
                        ' whatever default a new CLS_IntegradorPestanasInfo has.
                        If Not IsDBNull(Row("IDLIBRO")) Then .BookId = CInt(Row("IDLIBRO"))
                        If Not IsDBNull(Row("IDINTEGRADORCAMPOS")) Then .Id = CInt(Row("IDINTEGRADORCAMPOS"))
                        ' The text columns are not checked for DBNull, because ToString turns
                        ' DBNull into an empty string before Trim.
                        .PageDescription = Row("DESCRIPCIONPAGINA").ToString().Trim()
                        .PageName = Row("NOMBREPAGINA").ToString().Trim()
                        .RelationFieldName = Row("CAMPORELACIONADO").ToString().Trim()
                        ' The stored integer is cast to eRelationType without a range check, so a
                        ' number outside the enum is kept as that number.
                        If Not IsDBNull(Row("TIPORELACION")) Then .RelationType = CType(CInt(Row("TIPORELACION")), CLS_IntegradorPestanasInfo.eRelationType)
                        If Not IsDBNull(Row("IDCONFIGURACION")) Then .IdConfiguracion = CInt(Row("IDCONFIGURACION"))
                        If Not IsDBNull(Row("IDTABLAVISTA")) Then .ViewId = CInt(Row("IDTABLAVISTA"))
                        If Not IsDBNull(Row("ORDEN")) Then .OrderIndex = CInt(Row("ORDEN"))
                        ' Unlike the other text columns, this value is neither trimmed nor forced
                        ' to a string when it is DBNull, so it keeps the default instead.
                        If Not IsDBNull(Row("CAMPOPADRERELACIONAL")) Then .CampoPadreRelacional = CStr(Row("CAMPOPADRERELACIONAL"))

                    End With
                    Return result
                Else
                    Throw New Exception("prm Row esta nulo")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("GetEntityObject:{0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try

        End Function
        ''' <summary>
        ''' Sends every column except IDINTEGRADORCAMPOS as name, text value and kind. Numbers are
        ''' turned into strings first and tagged Numero, while text is tagged Texto. The integer
        ''' returned is whatever InsertinBook returns.
        ''' </summary>
        Public Function Insert(Additional As CLS_IntegradorPestanasInfo) As Integer
            Dim Resultado As Integer
            Try
                If Additional IsNot Nothing Then
                    With Additional
                        Dim Fields As New List(Of CLS_FieldValues)
                        Fields.Add(New CLS_FieldValues("IDLIBRO", CStr(.BookId), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("DESCRIPCIONPAGINA", .PageDescription, FieldType.Texto))
                        Fields.Add(New CLS_FieldValues("NOMBREPAGINA", .PageName, FieldType.Texto))
                        Fields.Add(New CLS_FieldValues("CAMPORELACIONADO", .RelationFieldName, FieldType.Texto))
                        ' The enum goes through CInt before CStr, so the column receives the
                        ' member's number, for example "2", not its name.
                        Fields.Add(New CLS_FieldValues("TIPORELACION", CStr(CInt(.RelationType)), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("IDCONFIGURACION", CStr(.IdConfiguracion), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("IDTABLAVISTA", CStr(.ViewId), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("ORDEN", CStr(.OrderIndex), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("CAMPOPADRERELACIONAL", .CampoPadreRelacional, FieldType.Texto))

                        Resultado = Functions.InsertinBook(BookName, Fields, Nothing, ConnectionString)
                    End With
                Else
                    Throw New Exception("prmAdditional esta nulo")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("Insert:{0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Resultado
        End Function

        ''' <summary>
        ''' Sends the same columns as Insert plus IDINTEGRADORCAMPOS, and passes Id widened to Long
        ''' to identify the row. This list, the Insert list and the row mapping must name the same
        ''' columns for values to round-trip.
        ''' </summary>
        Public Function Update(Additional As CLS_IntegradorPestanasInfo) As Integer
            Dim Resultado As Integer
            Try
                If Additional IsNot Nothing Then
                    With Additional
                        Dim Fields As New List(Of CLS_FieldValues)

                        Fields.Add(New CLS_FieldValues("IDINTEGRADORCAMPOS", CStr(.Id), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("IDLIBRO", CStr(.BookId), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("DESCRIPCIONPAGINA", .PageDescription, FieldType.Texto))
                        Fields.Add(New CLS_FieldValues("NOMBREPAGINA", .PageName, FieldType.Texto))
                        Fields.Add(New CLS_FieldValues("CAMPORELACIONADO", .RelationFieldName, FieldType.Texto))
                        Fields.Add(New CLS_FieldValues("TIPORELACION", CStr(CInt(.RelationType)), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("IDCONFIGURACION", CStr(.IdConfiguracion), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("IDTABLAVISTA", CStr(.ViewId), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("ORDEN", CStr(.OrderIndex), FieldType.Numero))
                        Fields.Add(New CLS_FieldValues("CAMPOPADRERELACIONAL", .CampoPadreRelacional, FieldType.Texto))
                        Resultado = Functions.UpdateinBook(BookName, Fields, Nothing, CLng(.Id), ConnectionString)
                    End With
                Else
                    Throw New Exception("prmAdditional esta nulo")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("Update:{0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Resultado
        End Function

        ''' <summary>
        ''' Query by example: each property is compared with a freshly constructed
        ''' CLS_IntegradorPestanasInfo, and only values that differ from that default become
        ''' filters. A value equal to the default therefore cannot be searched for. The filters
        ''' cover BookId, Id, the three text fields, RelationType, IdConfiguracion and OrderIndex.
        ''' </summary>
        Public Function FindBy(Additional As CLS_IntegradorPestanasInfo) As List(Of CLS_IntegradorPestanasInfo)
            Dim Result As List(Of CLS_IntegradorPestanasInfo) = Nothing
            Try
                If Additional IsNot Nothing Then
                    Dim Table As String = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                    If String.IsNullOrEmpty(Table) Then Throw New Exception(String.Format("No Existe Tabla para : {0}", BookName))
                    Dim mAdditional As New CLS_IntegradorPestanasInfo
                    Dim Where As New StringBuilder

                    With Additional
                        If mAdditional.BookId <> .BookId Then
                            ' " AND " is written only when the builder already holds a condition,
                            ' so the first filter never starts with a separator.
                            If Not String.IsNullOrEmpty(Where.ToString().Trim()) Then
                                Where.Append(" AND ")
                            End If

                            Where.Append(String.Format("{0}={1}", "IDLIBRO", .BookId))
                        End If

                        If mAdditional.Id <> .Id Then
                            If Not String.IsNullOrEmpty(Where.ToString().Trim()) Then
                                Where.Append(" AND ")
                            End If

                            Where.Append(String.Format("{0}={1}", "IDINTEGRADORCAMPOS", .Id))
                        End If

                        ' The text comparison ignores case and surrounding spaces. The LIKE built
                        ' below, however, uses the value as given, so " Datos" yields
                        ' DESCRIPCIONPAGINA LIKE '% Datos%'.
                        If .PageDescription.Trim().ToUpper() <> mAdditional.PageDescription.Trim().ToUpper() Then
                            If Not String.IsNullOrEmpty(Where.ToString().Trim()) Then
                                Where.Append(" AND ")
                            End If

                            ' Text filters match substrings: PageDescription "Datos" selects any
                            ' description that contains "Datos".
                            Where.Append(String.Format("{0} LIKE '%{1}%'", "DESCRIPCIONPAGINA", Funciones.sqlEscape(.PageDescription)))
                        End If

                        If .PageName.Trim().ToUpper() <> mAdditional.PageName.Trim().ToUpper() Then
                            If Not String.IsNullOrEmpty(Where.ToString().Trim()) Then
                                Where.Append(" AND ")
                            End If

                            Where.Append(String.Format("{0} LIKE '%{1}%'", "NOMBREPAGINA", Funciones.sqlEscape(.PageName)))
                        End If

                        If .RelationFieldName.Trim().ToUpper() <> mAdditional.RelationFieldName.Trim().ToUpper() Then
                            If Not String.IsNullOrEmpty(Where.ToString().Trim()) Then
                                Where.Append(" AND ")
                            End If

                            Where.Append(String.Format("{0} LIKE '%{1}%'", "CAMPORELACIONADO", Funciones.sqlEscape(.RelationFieldName)))
                        End If

                        ' The filter is written as the enum's number, in the same form Insert
                        ' stores it.
                        If .RelationType <> mAdditional.RelationType Then
                            If Not String.IsNullOrEmpty(Where.ToString().Trim()) Then
                                Where.Append(" AND ")
                            End If

                            Where.Append(String.Format("{0}={1}", "TIPORELACION", CInt(.RelationType)))
                        End If

                        If .IdConfiguracion <> mAdditional.IdConfiguracion Then
                            If Not String.IsNullOrEmpty(Where.ToString().Trim()) Then
                                Where.Append(" AND ")
                            End If

                            Where.Append(String.Format("{0}={1}", "IDCONFIGURACION", .IdConfiguracion))
                        End If

                        If .OrderIndex <> mAdditional.OrderIndex Then
                            If Not String.IsNullOrEmpty(Where.ToString().Trim()) Then
                                Where.Append(" AND ")
                            End If

                            Where.Append(String.Format("{0}={1}", "ORDEN", .OrderIndex))
                        End If

                    End With

                    ' Appending "1=1" keeps the WHERE clause valid when no filter was added. With
                    ' only IdConfiguracion 5 set, the clause reads "IDCONFIGURACION=5 AND 1=1",
                    ' and with no filters it is just "1=1", which returns every row.
                    If Not String.IsNullOrEmpty(Where.ToString()) Then Where.Append(" AND ")
                    Where.Append("1=1")
                    ' Results come back sorted by ORDEN ascending, so the list follows the stored
                    ' tab order.
                    Dim tabla As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} order by {2} asc", Table, Where.ToString(), "ORDEN"), ConnectionString)
                    ' When no row matches, the method returns Nothing rather than an empty list,
                    ' so callers must check for Nothing before iterating.
                    If tabla IsNot Nothing AndAlso tabla.Rows.Count > 0 Then
                        Result = New List(Of CLS_IntegradorPestanasInfo)
                        For Each reg As DataRow In tabla.Rows
                            Result.Add(GetEntityObject(reg))
                        Next
                    End If
                Else
                    Throw New Exception("prmAdditional esta nulo")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("FindBy:{0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns a flat table of every row whose IDLIBRO and IDINTEGRADORCAMPOS are not null,
        ''' ordered by ORDEN. IDCONFIGURACION is exposed as ID, IDINTEGRADORCAMPOS as IDPESTANA and
        ''' NOMBREPAGINA as NOMBRE. The DataTable comes straight from SqlHelper with no mapping.
        ''' </summary>
        Public Function GetSimpleReport() As DataTable
            Try
                Dim Table As String = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                If String.IsNullOrEmpty(Table) Then Throw New Exception(String.Format("No Existe Tabla para : {0}", BookName))
                Dim qSelect As New StringBuilder
                ' Each fragment goes on its own line through AppendLine, and the newlines act as
                ' the separators between SELECT, FROM, WHERE and ORDER BY.
                qSelect.AppendLine(String.Format("select {0} as ID, ", "IDCONFIGURACION"))
                qSelect.AppendLine(String.Format("{0} as {1}, ", "IDINTEGRADORCAMPOS", "IDPESTANA"))
                qSelect.AppendLine(String.Format("{0} as NOMBRE, {1} as DESCRIPCIONPAGINA, ", "NOMBREPAGINA", "DESCRIPCIONPAGINA"))
                qSelect.AppendLine(String.Format("{0} as CAMPORELACIONADO, {1} as TIPORELACION, ", "CAMPORELACIONADO", "TIPORELACION"))
                qSelect.AppendLine(String.Format("{0} as ORDEN ", "ORDEN"))
                qSelect.AppendLine(String.Format(" from {0} ", Table))
                qSelect.AppendLine(String.Format(" where {0} is not null ", "IDLIBRO"))
                qSelect.AppendLine(String.Format(" and {0} is not null ", "IDINTEGRADORCAMPOS"))
                qSelect.AppendLine(String.Format(" order by {0} asc", "ORDEN"))

                Dim tabla As DataTable = SqlHelper.ExecuteDatatable(qSelect.ToString(), ConnectionString)
                Return tabla
            Catch ex As Exception
                Dim message As String = String.Format("GetSimpleReport:{0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Builds the same query and column aliases as GetSimpleReport, plus an equality filter on
        ''' IDCONFIGURACION, so code that reads one report can read the other.
        ''' </summary>
        Public Function GetSimpleReportByIdConfig(idConfig As Integer) As DataTable
            Try
                Dim Table As String = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)

                If String.IsNullOrEmpty(Table) Then Throw New Exception(String.Format("No Existe Tabla para : {0}", BookName))
                Dim qSelect As New StringBuilder
                qSelect.AppendLine(String.Format("select {0} as ID, ", "IDCONFIGURACION"))
                qSelect.AppendLine(String.Format("{0} as {1}, ", "IDINTEGRADORCAMPOS", "IDPESTANA"))
                qSelect.AppendLine(String.Format("{0} as NOMBRE, {1} as DESCRIPCIONPAGINA, ", "NOMBREPAGINA", "DESCRIPCIONPAGINA"))
                qSelect.AppendLine(String.Format("{0} as CAMPORELACIONADO, {1} as TIPORELACION, ", "CAMPORELACIONADO", "TIPORELACION"))
                qSelect.AppendLine(String.Format("{0} as ORDEN ", "ORDEN"))
                qSelect.AppendLine(String.Format(" from {0} ", Table))
                qSelect.AppendLine(String.Format(" where {0} is not null ", "IDLIBRO"))
                qSelect.AppendLine(String.Format(" and {0} is not null ", "IDINTEGRADORCAMPOS"))
                ' idConfig is an Integer, so the condition can only be numeric, for example
                ' "IDCONFIGURACION = 3".
                qSelect.AppendLine(String.Format(" and {0} = {1} ", "IDCONFIGURACION", idConfig))
                qSelect.AppendLine(String.Format(" order by {0} asc", "ORDEN"))

                Dim tabla As DataTable = SqlHelper.ExecuteDatatable(qSelect.ToString(), ConnectionString)
                Return tabla
            Catch ex As Exception
                ' This method also uses the GetSimpleReport prefix, so console output and
                ' exception text do not show which of the two report methods failed.
                Dim message As String = String.Format("GetSimpleReport:{0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

    End Class
End Namespace
