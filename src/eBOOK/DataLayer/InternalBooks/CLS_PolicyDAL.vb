' Reads and writes policy configuration records held in a book whose header table name is looked
' up at run time from BookName, and builds grouped queries over the capture book that each
' configuration points to. Each reader maps result rows through the private
' GetPolicyInfo(DataRow). Insert and Update hand field/value lists to the shared book functions
' instead of writing SQL here. GetNextGroupFolio increments and reads back the running folio
' inside one transaction. Every query runs against ConnectionString, which is taken from the
' global configuration when present, so it must be set before any method is called.
Option Explicit On
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports System.Text
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports i = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions

Namespace eBook.DataLayer.InternalBooks

    Public Class CLS_PolicyDAL
        ''' <summary>
        ''' Logical book name passed to GetHeaderTableName and to the insert and update helpers. The
        ''' physical table name is resolved from it on every call rather than cached.
        ''' </summary>
        Public Const BookName As String = "dbCONF_CAPTURAS"

#Region "Constructors y destructores"
        ''' <summary>
        ''' VB names are case-insensitive, so _connectionString is the backing field of the
        ''' auto-property ConnectionString. If the global configuration is missing or its string is
        ''' empty, the property stays Nothing until a caller assigns it.
        ''' </summary>
        Public Sub New()
            If Not [GLOBAL].CONFIG Is Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    _connectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If
        End Sub
#End Region

#Region "Propiedades y atributos"
        Public Property ConnectionString As String
#End Region

#Region "Metodos y funciones"
        ''' <summary>
        ''' Returns a new list, empty when the query yields no rows, with one entry per header row.
        ''' An empty header table name raises an exception that the catch below rewraps, so the
        ''' caller sees "GetAllConfigurations error: " followed by the original message.
        ''' </summary>
        Public Function GetAllConfigurations() As List(Of EntityObjects.InternalBooks.CLS_PolicyConfigInfo)
            Dim Table As DataTable
            Dim HeaderTableName As String
            Dim ListOfPolicyFieldConfig As List(Of EntityObjects.InternalBooks.CLS_PolicyConfigInfo) = Nothing

            Try
                HeaderTableName = i.GetHeaderTableName(BookName, ConnectionString)
                If String.IsNullOrEmpty(HeaderTableName) Then
                    Throw New Exception(String.Format("No fue posíble encontrar la estructura de la tabla {0}.", BookName))
                End If

                Table = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}", HeaderTableName), Me.ConnectionString)
                ListOfPolicyFieldConfig = New List(Of EntityObjects.InternalBooks.CLS_PolicyConfigInfo)
                If Table IsNot Nothing Then
                    If Table.Rows.Count > 0 Then
                        For Each Row As DataRow In Table.Rows
                            ListOfPolicyFieldConfig.Add(GetPolicyInfo(Row))
                        Next
                    End If
                End If

                Return ListOfPolicyFieldConfig


            Catch ex As Exception
                ' The rethrown exception is a plain Exception carrying only the message text, so
                ' callers cannot tell the original exception type apart by catching it.
                Dim NewException As String
                NewException = String.Format("GetAllConfigurations error: {0}", ex.Message)
                System.Console.WriteLine(NewException)
                Throw New Exception(NewException)
            End Try
        End Function

        ''' <summary>
        ''' Looks up one configuration by its idManual value and maps only the first matching row.
        ''' Returns Nothing when no row matches. ConfigId is an Integer, so it is formatted straight
        ''' into the WHERE clause as a number.
        ''' </summary>
        Public Function GetPolicyInfo(ConfigId As Integer) As EntityObjects.InternalBooks.CLS_PolicyConfigInfo
            Dim HeaderTableName As String
            Dim Table As DataTable
            Dim Result As EntityObjects.InternalBooks.CLS_PolicyConfigInfo = Nothing
            Try
                HeaderTableName = i.GetHeaderTableName(BookName, Me.ConnectionString)
                Table = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE IdManual = {1}", HeaderTableName, ConfigId), Me.ConnectionString)
                If Table IsNot Nothing Then
                    If Table.Rows.Count > 0 Then
                        ' Failures inside the row mapper arrive already prefixed, so the final
                        ' message reads "GetPolicyInfo error: GetPolicyInfo error: ...".
                        Result = GetPolicyInfo(Table.Rows(0))
                    End If
                End If
            Catch ex As Exception
                Dim NewException As String
                NewException = String.Format("GetPolicyInfo error: {0}", ex.Message)
                System.Console.WriteLine(NewException)
                Throw New Exception(NewException)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Looks up one configuration by its Codigo column and returns Nothing when no row matches.
        ''' </summary>
        Public Function GetPolicyInfo(Code As String) As EntityObjects.InternalBooks.CLS_PolicyConfigInfo
            Dim HeaderTableName As String
            Dim Table As DataTable
            Dim Result As EntityObjects.InternalBooks.CLS_PolicyConfigInfo = Nothing
            Try
                HeaderTableName = i.GetHeaderTableName(BookName, Me.ConnectionString)
                ' A null Code becomes an empty string, and each single quote is doubled so the
                ' value stays inside the SQL literal. For example, O'Neil is sent as 'O''Neil'.
                Table = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = '{2}'", HeaderTableName, "Codigo", If(Code, String.Empty).Replace("'", "''")), Me.ConnectionString)
                If Table IsNot Nothing Then
                    If Table.Rows.Count > 0 Then
                        Result = GetPolicyInfo(Table.Rows(0))
                    End If
                End If
            Catch ex As Exception
                Dim NewException As String
                NewException = String.Format("GetPolicyInfo error: {0}", ex.Message)
                System.Console.WriteLine(NewException)
                Throw New Exception(NewException)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Shared mapper for every reader. Nullable numeric columns are copied only when they are
        ''' not DBNull, so those properties otherwise keep the entity's defaults. A Nothing row is
        ''' rejected with an exception, which the catch then rewraps.
        ''' </summary>
        Private Function GetPolicyInfo(row As DataRow) As EntityObjects.InternalBooks.CLS_PolicyConfigInfo
            Try
                If row IsNot Nothing Then
                    Dim result As New EntityObjects.InternalBooks.CLS_PolicyConfigInfo

                    If Not IsDBNull(row("Folio_Actual")) Then
                        result.ActualFolio = CLng(row("Folio_Actual"))
                    End If
                    If Not IsDBNull(row("IdLibro")) Then result.BookId = CInt(row("IdLibro"))
                    If Not IsDBNull(row("idManual")) Then result.Id = CInt(row("idManual"))

                    ' DBNull.ToString() returns an empty string, so null Codigo or Nombre values
                    ' become "" instead of failing.
                    result.Code = row("Codigo").ToString()
                    result.Name = row("Nombre").ToString()

                    ' CStr on a DBNull Estatus throws, and the catch surfaces it as a
                    ' GetPolicyInfo error. The comparison ignores case, so "ACTIVO" and "activo"
                    ' both set Activo. Any other text leaves Status at the entity's default.
                    Dim FieldStatus = CStr(row("Estatus"))
                    If String.Compare(FieldStatus, "Activo", True) = 0 Then result.Status = EntityObjects.InternalBooks.CLS_PolicyConfigInfo.eStatus.Activo

                    If Not IsDBNull(row("IdPlantilla")) Then result.TemplateId = CInt(row("IdPlantilla"))
                    If Not IsDBNull(row("IdSistemaContable")) Then result.AccountingSystemId = CInt(row("IdSistemaContable"))
                    Return result
                Else
                    Throw New Exception("Row se encuentra vacío")
                End If

            Catch ex As Exception
                Dim NewException As String
                NewException = String.Format("GetPolicyInfo error: {0}", ex.Message)
                System.Console.WriteLine(NewException)
                Throw New Exception(NewException)
            End Try
        End Function

        ''' <summary>
        ''' Returns only the idManual and Nombre columns of every configuration, as a lightweight
        ''' list for lookup screens. The table is returned as the helper produced it.
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Dim HeaderTableName As String
            Dim Table As DataTable
            Dim Result As DataTable = Nothing
            Try
                HeaderTableName = i.GetHeaderTableName(BookName, Me.ConnectionString)
                Table = SqlHelper.ExecuteDatatable(String.Format("SELECT {0},{1} FROM {2}", "idManual", "Nombre", HeaderTableName), Me.ConnectionString)
                Result = Table
            Catch ex As Exception
                Dim NewException As String
                NewException = String.Format("GetSimpleHelpTable error: {0}", ex.Message)
                System.Console.WriteLine(NewException)
                Throw New Exception(NewException)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Reserves the next folio for a configuration. The UPDATE raises Folio_Actual by one, then
        ''' the SELECT reads it back in the same transaction. If the stored value is 41, the row
        ''' becomes 42 and 42 is returned. TABLOCK with HOLDLOCK keeps the table locked until
        ''' COMMIT, so concurrent callers cannot read the same value.
        ''' </summary>
        Public Function GetNextGroupFolio(ConfigurationId As Integer) As Integer
            Dim HeaderTableName As String
            Dim Result As Integer
            Try
                HeaderTableName = i.GetHeaderTableName(BookName, Me.ConnectionString)
                Dim Sql As StringBuilder = New StringBuilder("BEGIN TRANSACTION")
                Sql.AppendLine()
                ' The format arguments are ordered {0}=column, {1}=table, {2}=id, which differs
                ' from the SELECT on the next line. Keep that order in mind when editing either
                ' line.
                Sql.AppendLine(String.Format("UPDATE {1} WITH (TABLOCK, HOLDLOCK) SET {0} = ({0} + 1) WHERE idManual = {2}", "Folio_Actual", HeaderTableName, ConfigurationId))
                Sql.AppendLine(String.Format("SELECT {1} as Folio_Actual FROM {0} WHERE idManual = {2}", HeaderTableName, "Folio_Actual", ConfigurationId))
                Sql.AppendLine("COMMIT TRANSACTION")
                ' The UPDATE yields no result set, so the scalar comes from the SELECT. If no row
                ' has that idManual, nothing is updated and the SELECT returns no row.
                Result = CInt(SqlHelper.ExecuteScalar(Sql.ToString(), Me.ConnectionString))
            Catch ex As Exception
                Dim NewException As String
                NewException = String.Format("GetAllConfigurations error: {0}", ex.Message)
                System.Console.WriteLine(NewException)
                Throw New Exception(NewException)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Maps the entity to column/value pairs for the shared insert routine. idManual is not
        ''' supplied, so the caller does not choose the new record's identifier here. Codigo is the
        ''' only pair flagged Clave.
        ''' </summary>
        Public Function Insert(PolicyConfigInfo As EntityObjects.InternalBooks.CLS_PolicyConfigInfo) As Integer
            Dim CollectionFieldValues As New List(Of Common.DataLayer.CLS_FieldValues)

            With PolicyConfigInfo
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("Folio_Actual", .ActualFolio, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("IdLibro", .BookId, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("Codigo", .Code, eBOOK.DataLayer.ModEnums.FieldType.Clave))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("Nombre", .Name, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("Estatus", .Status.ToString(), eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("IdPlantilla", .TemplateId, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("IdSistemaContable", .AccountingSystemId, eBOOK.DataLayer.ModEnums.FieldType.Numero))
            End With
            Return DataLayer.Functions.InsertinBook(BookName, CollectionFieldValues, Nothing)
        End Function

        ''' <summary>
        ''' Sends the same pairs as Insert plus idManual, and passes the absolute value of Id as the
        ''' record key to the shared update routine.
        ''' </summary>
        Public Function Update(PolicyConfigInfo As EntityObjects.InternalBooks.CLS_PolicyConfigInfo) As Long
            Dim CollectionFieldValues As New List(Of Common.DataLayer.CLS_FieldValues)

            With PolicyConfigInfo
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("Folio_Actual", .ActualFolio, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("IdLibro", .BookId, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("Codigo", .Code, eBOOK.DataLayer.ModEnums.FieldType.Clave))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("Nombre", .Name, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("Estatus", .Status.ToString(), eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("IdPlantilla", .TemplateId, eBOOK.DataLayer.ModEnums.FieldType.Texto))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("idManual", .Id, eBOOK.DataLayer.ModEnums.FieldType.Numero))
                CollectionFieldValues.Add(New Common.DataLayer.CLS_FieldValues("IdSistemaContable", .AccountingSystemId, eBOOK.DataLayer.ModEnums.FieldType.Numero))
            End With
            Return DataLayer.Functions.UpdateinBook(BookName, CollectionFieldValues, Nothing, Math.Abs(PolicyConfigInfo.Id))
        End Function

        ''' <summary>
        ''' Builds one row per distinct group value for documents captured under this configuration.
        ''' It reads from the capture book named by PolicyConfigInfo.BookId, not from this class's
        ''' book. Both the IdCaptura field and the group field must be present in PolicyFieldList,
        ''' or an exception is raised before any query runs.
        ''' </summary>
        Public Function GetGroupHelpDocuments(PolicyConfigInfo As EntityObjects.InternalBooks.CLS_PolicyConfigInfo, PolicyFieldList As List(Of EntityObjects.InternalBooks.CLS_PolicyFieldConfigInfo)) As DataTable
            Dim CapturasBookName As String
            Dim Table As DataTable
            Dim GroupField As String
            Dim IdCapturaField As String

            Dim ExtraFieldName As String
            Dim ExtraFieldName1 As String
            Dim ExtraFieldName2 As String

            Table = Nothing

            Try

                Dim IdCapturaFieldItem = GetIdCapturaField(PolicyFieldList)
                If IdCapturaFieldItem Is Nothing Then
                    Throw New Exception("Falta configurar en el libro maestro un campo de Id de captura")
                End If
                IdCapturaField = IdCapturaFieldItem.FieldName

                Dim GroupFieldItem = GetGroupField(PolicyFieldList)
                If GroupFieldItem Is Nothing Then
                    Throw New Exception("Falta configurar en el libro maestro el campo de agrupador")
                End If
                GroupField = GroupFieldItem.FieldName


                'Busca los primeros 3 documentos auxiliares
                ExtraFieldName = String.Empty
                ExtraFieldName1 = String.Empty
                ExtraFieldName2 = String.Empty

                Dim ExtraCounter As Integer = 0
                If PolicyFieldList IsNot Nothing Then
                    If PolicyFieldList.Count > 0 Then
                        For Each objPolicyField In PolicyFieldList
                            ' A field counts as an extra column when its section is GroupInfo
                            ' (compared ignoring case) and it is neither the IdCaptura field nor
                            ' the group field. Only the first three such fields are used; later
                            ' matches still raise the counter but are ignored.
                            If String.Compare(objPolicyField.SectionType, EntityObjects.InternalBooks.CLS_PolicyFieldConfigInfo.cSectionType.GroupInfo, True) = 0 AndAlso
                                objPolicyField.IsIdCaptura = False AndAlso objPolicyField.IsGroup = False Then
                                If ExtraCounter = 0 Then ExtraFieldName = objPolicyField.FieldName
                                If ExtraCounter = 1 Then ExtraFieldName1 = objPolicyField.FieldName
                                If ExtraCounter = 2 Then ExtraFieldName2 = objPolicyField.FieldName
                                ExtraCounter = ExtraCounter + 1
                            End If
                        Next
                    End If
                End If


                ' The select list and the GROUP BY list are built from the same variables in the
                ' same order, so every non-aggregated column is also grouped. If this order is
                ' changed on one side only, the query becomes invalid.
                CapturasBookName = i.GetHeaderTableName(PolicyConfigInfo.BookId, Me.ConnectionString)
                Dim SqlQuery As StringBuilder = New StringBuilder()
                SqlQuery.Append(String.Format("SELECT {0}", GroupField))
                SqlQuery.Append(CStr(IIf(Not String.IsNullOrEmpty(ExtraFieldName), String.Format(", {0}", ExtraFieldName), String.Empty)))
                SqlQuery.Append(CStr(IIf(Not String.IsNullOrEmpty(ExtraFieldName1), String.Format(", {0}", ExtraFieldName1), String.Empty)))
                SqlQuery.Append(CStr(IIf(Not String.IsNullOrEmpty(ExtraFieldName2), String.Format(", {0}", ExtraFieldName2), String.Empty)))

                ' With group field G, one extra column E, capture field C, table T and
                ' configuration 5, the finished query is: SELECT G, E, MIN(C) as idCaptura FROM T
                ' WHERE C IN (SELECT C FROM T WHERE idManual = 5 AND estatusCaptura in the two
                ' open states) GROUP BY G, E. The result is the lowest capture id for each group.
                SqlQuery.Append(String.Format(", MIN({1}) as idCaptura FROM {0} WHERE {1} IN " & _
                                                "(SELECT {1} FROM {0} WHERE idManual = {2} " & _
                                                "AND (estatusCaptura = 'SALDOS MASIVOS' OR estatusCaptura = 'FOLIO_ABIERTO')) " & _
                                                "GROUP BY ", CapturasBookName, IdCapturaField, PolicyConfigInfo.Id))
                SqlQuery.Append(String.Format("{0}", GroupField))
                SqlQuery.Append(CStr(IIf(Not String.IsNullOrEmpty(ExtraFieldName), String.Format(", {0}", ExtraFieldName), String.Empty)))
                SqlQuery.Append(CStr(IIf(Not String.IsNullOrEmpty(ExtraFieldName1), String.Format(", {0}", ExtraFieldName1), String.Empty)))
                SqlQuery.Append(CStr(IIf(Not String.IsNullOrEmpty(ExtraFieldName2), String.Format(", {0}", ExtraFieldName2), String.Empty)))


                Table = SqlHelper.ExecuteDatatable(SqlQuery.ToString(), Me.ConnectionString)

                Return Table

            Catch ex As Exception
                Dim NewException As String
                NewException = String.Format("GetGroupHelpDocuments: {0}", ex.Message)
                System.Console.WriteLine(NewException)
                Throw New Exception(NewException)
            End Try


        End Function

        ''' <summary>
        ''' Returns the first field flagged IsIdCaptura, or Nothing for a null list, an empty list
        ''' or a list with no such field. GetGroupHelpDocuments depends on that Nothing result to
        ''' report the missing configuration.
        ''' </summary>
        Public Function GetIdCapturaField(PolicyFieldList As List(Of EntityObjects.InternalBooks.CLS_PolicyFieldConfigInfo)) As EntityObjects.InternalBooks.CLS_PolicyFieldConfigInfo
            Dim ResultItem As EntityObjects.InternalBooks.CLS_PolicyFieldConfigInfo = Nothing
            If PolicyFieldList IsNot Nothing Then
                If PolicyFieldList.Count > 0 Then
                    For Each PolicyFieldItem In PolicyFieldList
                        If PolicyFieldItem.IsIdCaptura = True Then
                            ResultItem = PolicyFieldItem
                            Exit For
                        End If
                    Next
                End If
            End If
            Return ResultItem
        End Function

        ''' <summary>
        ''' Same first-match search as GetIdCapturaField, applied to the IsGroup flag. If several
        ''' fields are flagged, only the earliest in list order is used.
        ''' </summary>
        Public Function GetGroupField(PolicyFieldList As List(Of EntityObjects.InternalBooks.CLS_PolicyFieldConfigInfo)) As EntityObjects.InternalBooks.CLS_PolicyFieldConfigInfo
            Dim ResultItem As EntityObjects.InternalBooks.CLS_PolicyFieldConfigInfo = Nothing
            If PolicyFieldList IsNot Nothing Then
                If PolicyFieldList.Count > 0 Then
                    For Each PolicyFieldItem In PolicyFieldList
                        If PolicyFieldItem.IsGroup = True Then
                            ResultItem = PolicyFieldItem
                            Exit For
                        End If
                    Next
                End If
            End If
            Return ResultItem
        End Function
#End Region

    End Class

End Namespace
