' Reads and writes semaphore configuration records stored in the "iSemaphoreConfig" book, whose
' physical table name is looked up again through CLS_MAESTRA.GetHeaderTableName on every call.
' Reads build SQL text with String.Format, run it through SqlHelper and turn each returned DataRow
' into a CLS_SemaphoreConfigInfo with GetEntityObject(DataRow), which both single-record lookups
' and FindBy reuse. Inserts and updates do not write SQL themselves; they hand a list of
' CLS_FieldValues to Functions.InsertinBook or Functions.UpdateinBook. ConnectionString is the
' only instance state, filled from the global configuration at construction, and every method
' passes it to each database call. Most methods catch any error, write it to the console and
' rethrow a plain Exception with a prefixed message.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports System.Text

Namespace eBOOK.DataLayer.InternalBooks

    Public Class CLS_SemaphoreConfigDAL

        ''' <summary>
        ''' Stays Nothing when the global configuration is absent or its system connection string is
        ''' empty, so in that case callers must assign it before using any other member.
        ''' </summary>
        Public Property ConnectionString As String

        ''' <summary>
        ''' Logical book key: it is resolved to a header table name for raw SQL and passed as is to
        ''' the generic insert and update helpers.
        ''' </summary>
        Public Const BookName As String = "iSemaphoreConfig"

        Public Sub New()
            ' The checks are nested so that a missing CONFIG object never throws here; the
            ' property just keeps its default.
            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the record whose [Id] equals the argument, or Nothing when no row matches; the
        ''' integer goes into the SQL text as digits, so Id 42 gives "SELECT * FROM [table] WHERE
        ''' [Id] = 42".
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Int32) As CLS_SemaphoreConfigInfo
            Dim oEntityObject As CLS_SemaphoreConfigInfo = Nothing
            Try
                ' A new CLS_MAESTRA is created per call and given this instance's connection
                ' string, so the table name always comes from the same database the query runs
                ' against.
                Dim headerTableName As String = New CLS_MAESTRA() With {
                    .ConnectionString = ConnectionString
                }.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(headerTableName) Then
                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM [{0}] WHERE [Id] = {1}", headerTableName, Id), ConnectionString)
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            oEntityObject = Me.GetEntityObject(dt.Rows(0))
                        End If
                    End If
                Else
                    ' This throw sits inside the Try, so callers receive it rewrapped as "Error:
                    ' No se encontró el libro ..." rather than in this exact form.
                    Throw New Exception(String.Format("No se encontró el libro '{0}' en el sistema Pro@ctivos", BookName))
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                ' Callers only get a plain Exception whose message carries the original text; the
                ' original exception object is not attached.
                Throw New Exception(msg)
            End Try
            Return oEntityObject
        End Function

        ''' <summary>
        ''' Same lookup as the Id overload but by [Code]; only the first row is mapped if several
        ''' rows share a code.
        ''' </summary>
        Public Function GetEntityObject(ByVal Code As String) As CLS_SemaphoreConfigInfo
            Dim oEntityObject As CLS_SemaphoreConfigInfo = Nothing
            Try
                Dim headerTableName As String = New CLS_MAESTRA() With {
                    .ConnectionString = ConnectionString
                }.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(headerTableName) Then
                    ' Single quotes in the code are doubled before it is placed in the string
                    ' literal, e.g. O'Brien becomes 'O''Brien'.
                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM [{0}] WHERE [{1}] = '{2}'", headerTableName, "Code", Replace(Code, "'", "''")), ConnectionString)
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            oEntityObject = Me.GetEntityObject(dt.Rows(0))
                        End If
                    End If
                Else
                    Throw New Exception(String.Format("No se encontró el libro '{0}' en el sistema Pro@ctivos", BookName))
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return oEntityObject
        End Function

        ''' <summary>
        ''' Maps one row of the header table onto a new entity; every other read in this class goes
        ''' through here, so any column rename must be mirrored in this method, Insert, Update and
        ''' FindBy.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_SemaphoreConfigInfo
            Dim obj As CLS_SemaphoreConfigInfo
            Try
                ' A Nothing row ends in the "Código: 801" exception, which the Catch below rewraps
                ' with the DataRow prefix.
                If Row IsNot Nothing Then
                    Dim oEntityObject As New CLS_SemaphoreConfigInfo
                    With oEntityObject
                        If Not IsDBNull(Row("Id")) Then .Id = CType(Row("Id"), Int32)
                        ' Code, Name and Description use ToString, so a DBNull value becomes an
                        ' empty string instead of failing; a missing column still throws and is
                        ' rewrapped.
                        .Code = Row("Code").ToString.Trim
                        .Name = Row("Name").ToString.Trim
                        .Description = Row("Description").ToString.Trim
                        ' Nullable columns are read only when not DBNull; otherwise the property
                        ' keeps whatever default a new CLS_SemaphoreConfigInfo holds.
                        If Not IsDBNull(Row("ScheduleId")) Then
                            .ScheduleId = CInt(Row("ScheduleId"))
                        End If
                        If Not IsDBNull(Row("WorkspaceId")) Then .WorkspaceId = CInt(Row("WorkspaceId"))
                        ' The database column names are in Spanish (Verde, Amarillo, Rojo) while
                        ' the properties use Green, Yellow and Red; this is where the two names
                        ' meet.
                        If Not IsDBNull(Row("FilterVerde")) Then .GreenFilterId = CInt(Row("FilterVerde"))
                        If Not IsDBNull(Row("FilterAmarillo")) Then .YellowFilterId = CInt(Row("FilterAmarillo"))
                        If Not IsDBNull(Row("FilterRojo")) Then .RedFilterId = CInt(Row("FilterRojo"))
                        If Not IsDBNull(Row("GreenReportId")) Then
                            .ReportGreenId = CType(Row("GreenReportId"), Int32)
                        End If
                        If Not IsDBNull(Row("YellowReportId")) Then
                            .ReportYellowId = CType(Row("YellowReportId"), Int32)
                        End If
                        If Not IsDBNull(Row("RedReportId")) Then
                            .ReportRedId = CType(Row("RedReportId"), Int32)
                        End If
                        If Not IsDBNull(Row("PrincipalReportId")) Then
                            .PrincipalReportId = CType(Row("PrincipalReportId"), Int32)
                        End If
                        If Not IsDBNull(Row("GreenDescription")) Then
                            .DescriptionGreen = CType(Row("GreenDescription"), String)
                        End If
                        If Not IsDBNull(Row("RedDescription")) Then
                            .DescriptionRed = CType(Row("RedDescription"), String)
                        End If
                        If Not IsDBNull(Row("YellowDescription")) Then
                            .DescriptionYellow = CType(Row("YellowDescription"), String)
                        End If
                        ' Insert and Update store this flag as 1 or 0, and the VB conversion turns
                        ' a nonzero number into True.
                        If Not IsDBNull(Row("UsarAgenda")) Then
                            .UsarAgenda = CType(Row("UsarAgenda"), Boolean)
                        End If
                    End With
                    obj = oEntityObject
                Else
                    Throw New Exception("Código: 801")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error al obtener el objeto a partir del DataRow: Mensaje: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return obj
        End Function

        ''' <summary>
        ''' Returns the [Id] for a code. It has no Try block, so database errors reach the caller
        ''' unwrapped, while a missing book still throws the "No se encontró" message.
        ''' </summary>
        Public Function GetId(ByVal Code As String) As Integer
            Dim headerTableName As String = New CLS_MAESTRA() With {
                .ConnectionString = ConnectionString
            }.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(headerTableName) Then
                Return CType(SqlHelper.ExecuteScalar(String.Format("SELECT [Id] FROM [{0}] WHERE [{1}] = '{2}'", headerTableName, "Code", Replace(Code, "'", "''")), ConnectionString), Int32)
            Else
                Throw New Exception(String.Format("No se encontró el libro '{0}' en el sistema Pro@ctivos", BookName))
            End If
        End Function

        ''' <summary>
        ''' Writes every property, numeric ones turned into strings with CStr, so unset values are
        ''' stored as the entity's defaults rather than skipped. Id is not sent, and the Integer
        ''' returned is whatever Functions.InsertinBook returns.
        ''' </summary>
        Public Function Insert(ByVal Additional As CLS_SemaphoreConfigInfo) As Integer
            Dim i As Integer
            Try
                If Additional IsNot Nothing Then
                    Dim addData As List(Of CLS_FieldValues)
                    With Additional
                        addData = New List(Of CLS_FieldValues)
                        ' Code is the only field tagged FieldType.Clave; the rest are Texto or
                        ' Numero.
                        addData.Add(New CLS_FieldValues("Code", .Code, FieldType.Clave))
                        addData.Add(New CLS_FieldValues("Description", .Description, FieldType.Texto))
                        addData.Add(New CLS_FieldValues("Name", .Name, FieldType.Texto))
                        addData.Add(New CLS_FieldValues("ScheduleId", CStr(.ScheduleId), FieldType.Numero))

                        addData.Add(New CLS_FieldValues("WorkspaceId", CStr(.WorkspaceId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("FilterAmarillo", CStr(.YellowFilterId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("FilterVerde", CStr(.GreenFilterId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("FilterRojo", CStr(.RedFilterId), FieldType.Numero))

                        addData.Add(New CLS_FieldValues("GreenReportId", CStr(.ReportGreenId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("YellowReportId", CStr(.ReportYellowId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("RedReportId", CStr(.ReportRedId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("PrincipalReportId", CStr(.PrincipalReportId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("GreenDescription", .DescriptionGreen, FieldType.Texto))
                        addData.Add(New CLS_FieldValues("RedDescription", .DescriptionRed, FieldType.Texto))
                        addData.Add(New CLS_FieldValues("YellowDescription", .DescriptionYellow, FieldType.Texto))
                        ' The Boolean is stored as "1" for True and "0" for False, matching the
                        ' numeric conversion in GetEntityObject(DataRow).
                        addData.Add(New CLS_FieldValues("UsarAgenda", CStr(IIf(.UsarAgenda, 1, 0)), FieldType.Numero))
                        i = Functions.InsertinBook(BookName, addData, Nothing, ConnectionString)
                    End With
                Else
                    Throw New Exception("Código: 801")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error al insertar: Mensaje: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return i
        End Function

        ''' <summary>
        ''' Sends the same field list as Insert with Id in front, and also passes .Id on its own to
        ''' Functions.UpdateinBook to pick the record to change; the two lists must stay in step
        ''' when columns are added.
        ''' </summary>
        Public Function Update(ByVal Additional As CLS_SemaphoreConfigInfo) As Integer
            Dim i As Integer
            Try
                If Additional IsNot Nothing Then
                    Dim addData As List(Of CLS_FieldValues)
                    With Additional
                        addData = New List(Of CLS_FieldValues)
                        addData.Add(New CLS_FieldValues("Id", CStr(.Id), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("Code", .Code, FieldType.Clave))
                        addData.Add(New CLS_FieldValues("Description", .Description, FieldType.Texto))
                        addData.Add(New CLS_FieldValues("Name", .Name, FieldType.Texto))
                        addData.Add(New CLS_FieldValues("ScheduleId", CStr(.ScheduleId), FieldType.Numero))

                        addData.Add(New CLS_FieldValues("WorkspaceId", CStr(.WorkspaceId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("FilterAmarillo", CStr(.YellowFilterId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("FilterVerde", CStr(.GreenFilterId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("FilterRojo", CStr(.RedFilterId), FieldType.Numero))

                        addData.Add(New CLS_FieldValues("GreenReportId", CStr(.ReportGreenId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("YellowReportId", CStr(.ReportYellowId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("RedReportId", CStr(.ReportRedId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("PrincipalReportId", CStr(.PrincipalReportId), FieldType.Numero))
                        addData.Add(New CLS_FieldValues("GreenDescription", .DescriptionGreen, FieldType.Texto))
                        addData.Add(New CLS_FieldValues("RedDescription", .DescriptionRed, FieldType.Texto))
                        addData.Add(New CLS_FieldValues("YellowDescription", .DescriptionYellow, FieldType.Texto))
                        addData.Add(New CLS_FieldValues("UsarAgenda", CStr(IIf(.UsarAgenda, 1, 0)), FieldType.Numero))
                        i = Functions.UpdateinBook(BookName, addData, Nothing, .Id, ConnectionString)
                    End With
                Else
                    Throw New Exception("Código: 801")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("Error al actualizar: Mensaje {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return i
        End Function

        Public Function Delete(ByVal ConfigurationID As Integer) As Integer
            Dim i As Integer
            Dim headerTableName As String = New CLS_MAESTRA() With {
                .ConnectionString = ConnectionString
            }.GetHeaderTableName(BookName)

            ' Unlike the other methods, an unknown book does not throw here; the method just
            ' returns 0.
            If Not String.IsNullOrEmpty(headerTableName) Then
                i = CType(SqlHelper.ExecuteScalar(String.Format("DELETE [{0}] WHERE [{1}] = {2}; SELECT @@ROWCOUNT", headerTableName, "Id", ConfigurationID), ConnectionString), Int32)
            End If
            Return i
        End Function

        ''' <summary>
        ''' Query by example: each property that differs from a freshly built
        ''' CLS_SemaphoreConfigInfo adds an AND condition, so a property left at its default is
        ''' never filtered on, and a search for the default value itself cannot be expressed.
        ''' </summary>
        Public Function FindBy(ByVal SemaphoreConfig As CLS_SemaphoreConfigInfo) As List(Of CLS_SemaphoreConfigInfo)
            If SemaphoreConfig Is Nothing Then
                Throw New Exception("Código: 801")
            End If

            ' "WHERE 1=1" lets every condition start with " AND " whatever mix of properties is
            ' set; with nothing set, all rows are returned.
            Dim wClause As String = "WHERE 1=1"
            Dim oDefaultValues As New CLS_SemaphoreConfigInfo
            With SemaphoreConfig
                ' String properties are compared to the defaults ignoring case, and a differing
                ' value is escaped with PROCNASA.Funciones.sqlEscape before it is quoted.
                If String.Compare(.Code, oDefaultValues.Code, True) <> 0 Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "Code", PROCNASA.Funciones.sqlEscape(.Code))
                End If
                If String.Compare(.Description, oDefaultValues.Description, True) <> 0 Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "Description", PROCNASA.Funciones.sqlEscape(.Description))
                End If
                If .GreenFilterId <> oDefaultValues.GreenFilterId Then
                    ' Filter ids go in unquoted, e.g. GreenFilterId 5 adds " AND [FilterVerde] =
                    ' 5".
                    wClause &= String.Format(" AND [{0}] = {1}", "FilterVerde", .GreenFilterId)
                End If
                If .YellowFilterId <> oDefaultValues.YellowFilterId Then
                    wClause &= String.Format(" AND [{0}] = {1}", "FilterAmarillo", .YellowFilterId)
                End If
                If .RedFilterId <> oDefaultValues.RedFilterId Then
                    wClause &= String.Format(" AND [{0}] = {1}", "FilterRojo", .RedFilterId)
                End If
                If .Id <> oDefaultValues.Id Then
                    wClause &= String.Format(" AND [{0}] = {1}", "Id", .Id)
                End If
                If String.Compare(.Name, oDefaultValues.Name, True) <> 0 Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "Name", PROCNASA.Funciones.sqlEscape(.Name))
                End If
                If .WorkspaceId <> oDefaultValues.WorkspaceId Then
                    ' From here on the numeric ids are placed inside quotes, e.g. WorkspaceId 3
                    ' adds " AND [WorkspaceId] = '3'", and SQL Server converts the string for the
                    ' comparison.
                    wClause &= String.Format(" AND [{0}] = '{1}'", "WorkspaceId", .WorkspaceId)
                End If

                If .ScheduleId <> oDefaultValues.ScheduleId Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "ScheduleId", .ScheduleId)
                End If

                If .ReportGreenId <> oDefaultValues.ReportGreenId Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "GreenReportId", .ReportGreenId)
                End If
                If .ReportRedId <> oDefaultValues.ReportRedId Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "RedReportId", .ReportRedId)
                End If
                If .ReportYellowId <> oDefaultValues.ReportYellowId Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "YellowReportId", .ReportYellowId)
                End If
                If .PrincipalReportId <> oDefaultValues.PrincipalReportId Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "PrincipalReportId", .PrincipalReportId)
                End If
                If String.Compare(.DescriptionGreen, oDefaultValues.DescriptionGreen, True) <> 0 Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "GreenDescription", PROCNASA.Funciones.sqlEscape(.DescriptionGreen))
                End If
                If String.Compare(.DescriptionRed, oDefaultValues.DescriptionRed, True) <> 0 Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "RedDescription", PROCNASA.Funciones.sqlEscape(.DescriptionRed))
                End If
                If String.Compare(.DescriptionYellow, oDefaultValues.DescriptionYellow, True) <> 0 Then
                    wClause &= String.Format(" AND [{0}] = '{1}'", "YellowDescription", PROCNASA.Funciones.sqlEscape(.DescriptionYellow))
                End If
                If .UsarAgenda <> oDefaultValues.UsarAgenda Then
                    ' A Boolean formats as the text True or False, so this condition reads
                    ' [UsarAgenda] = 'True' or 'False'.
                    wClause &= String.Format(" AND [{0}] = '{1}'", "UsarAgenda", .UsarAgenda)
                End If
            End With

            ' The table name is resolved only after the WHERE text is built, so a Nothing argument
            ' fails with "Código: 801" before any database access.
            Dim headerTableName As String = New CLS_MAESTRA() With {
                .ConnectionString = ConnectionString
            }.GetHeaderTableName(BookName)

            If String.IsNullOrEmpty(headerTableName) Then
                Throw New Exception(String.Format("No se encontró el libro '{0}' en el sistema Pro@ctivos", BookName))
            End If

            ' Results are ordered by [Code], and each row goes through GetEntityObject(DataRow),
            ' so one bad row aborts the whole search with the wrapped mapping error.
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM [{0}] {1} ORDER BY [{2}]", headerTableName, wClause, "Code"), ConnectionString)
            ' The list is always returned, empty when no row matches, never Nothing.
            Dim lst As New List(Of CLS_SemaphoreConfigInfo)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows
                        lst.Add(Me.GetEntityObject(row))
                    Next
                End If
            End If
            Return lst
        End Function

        ''' <summary>
        ''' Returns the raw DataTable for a listing ordered by [Id], limited to the identity, name,
        ''' workspace, schedule and the three filter columns; the report ids, colour descriptions
        ''' and UsarAgenda flag are left out.
        ''' </summary>
        Public Function GetSimpleReport() As DataTable
            Try
                Dim headerTableName As String = New CLS_MAESTRA() With {
                    .ConnectionString = ConnectionString
                }.GetHeaderTableName(BookName)

                If String.IsNullOrEmpty(headerTableName) Then
                    Throw New Exception(String.Format("No se encontró el libro '{0}' en el sistema Pro@ctivos", BookName))
                End If

                Dim sQuery As New StringBuilder
                ' Each fragment goes on its own line, and the leading commas let a column line be
                ' added or removed without touching its neighbours.
                sQuery.AppendLine(String.Format("SELECT [{0}] ", "Id"))
                sQuery.AppendLine(String.Format(", [{0}], [{1}], [{2}] ", "Code", "Name", "Description"))
                sQuery.AppendLine(String.Format(", [{0}], [{1}], [{2}] ", "WorkspaceId", "ScheduleId", "FilterVerde"))
                sQuery.AppendLine(String.Format(", [{0}], [{1}] ", "FilterAmarillo", "FilterRojo"))
                sQuery.AppendLine(String.Format("FROM [{0}] ", headerTableName))
                sQuery.AppendLine(String.Format("ORDER BY [{0}] ", "Id"))

                Return SqlHelper.ExecuteDatatable(sQuery.ToString, ConnectionString)

            Catch ex As Exception
                Dim msg As String = String.Format("Error: Mensaje: {0}", ex.Message)
                Console.WriteLine(msg)
                ' Like the lookups, any failure, a missing book included, reaches the caller as a
                ' plain Exception prefixed with "Error: Mensaje:".
                Throw New Exception(msg)
            End Try

        End Function

    End Class

End Namespace
