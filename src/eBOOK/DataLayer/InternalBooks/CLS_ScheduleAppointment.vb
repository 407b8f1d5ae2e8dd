Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace eBOOK.DataLayer.InternalBooks
    ''' <summary>
    ''' Maps appointment rows between a schedule book's header table and CLS_ScheduleAppointmentInfo
    ''' objects, and builds the filtered, counting and multi-book queries that read them back. Reads
    ''' resolve the physical table with CLS_MAESTRA.GetHeaderTableName, run SQL through the
    ''' data-access helpers and turn each row into an entity with GetEntityObject(DataRow). Writes
    ''' turn an entity into a list of CLS_FieldValues and hand it to Functions.InsertinBook or
    ''' UpdateinBook. Instances carry two pieces of state: ConnectionString, seeded by the
    ''' constructor from CONFIG, and ScheduleConfigInfo. When ScheduleConfigInfo is set it picks the
    ''' book by BookId and supplies the NU_AGENDA code; when it is Nothing the methods fall back to
    ''' the Agenda_Sistema book. GetExpiredActivitiesNumber and GetAppointments take their
    ''' configuration as arguments, while the other methods read the property at call time.
    ''' </summary>
    Public Class CLS_ScheduleAppointment

#Region "Constantes"
        ''' <summary>
        ''' Name of the default system book. The methods below repeat the literal Agenda_Sistema
        ''' rather than referencing this constant, so changing the value here alone does not
        ''' redirect them to another book.
        ''' </summary>
        Public Const BookName As String = "Agenda_Sistema"
#End Region

#Region "Atributos privados"
#End Region

#Region "Atributos"

        ''' <summary>
        ''' Connection string used for every lookup, query and write in this class. The constructor
        ''' leaves it Nothing when CONFIG is missing or its SystemConnectionString is empty, and
        ''' callers can overwrite it after construction.
        ''' </summary>
        Public Property ConnectionString As String
        ''' <summary>
        ''' Selects the target book. When set, BookId names the book whose header table is read or
        ''' written, and Code fills NU_AGENDA for inserts and updates and filters searches. When
        ''' Nothing, reads and writes go to the Agenda_Sistema book, and searches match NU_AGENDA
        ''' against that name.
        ''' </summary>
        Public Property ScheduleConfigInfo As CLS_ScheduleConfigInfo

#End Region

#Region "Constructores"

        ''' <summary>
        ''' Copies the global connection string only when CONFIG exists and holds a non-empty value,
        ''' so construction does not fail on missing configuration. ScheduleConfigInfo starts as
        ''' Nothing, meaning the default book.
        ''' </summary>
        Sub New()
            If CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                Me.ConnectionString = CONFIG.SystemConnectionString
            End If
        End Sub

#End Region

#Region "Metodos Públicos"

#Region "Metodos Generados"

        ''' <summary>
        ''' Loads one appointment by primary key. It resolves the header table for the current book,
        ''' selects the row whose ID equals Id and maps the first row through
        ''' GetEntityObject(DataRow). Returns Nothing when the table name cannot be resolved or no
        ''' row matches, for example after DeleteAppointment has negated that ID. Errors are written
        ''' to the console and rethrown.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Long) As CLS_ScheduleAppointmentInfo

            Dim resultado As CLS_ScheduleAppointmentInfo = Nothing
            Try

                ' The helper gets this instance's connection string so the table name is looked up
                ' in the same database the data is then read from.
                Dim objMaestra As New CLS_MAESTRA
                objMaestra.ConnectionString = Me.ConnectionString
                Dim HeaderTable As String
                ' With a configuration the book comes from its BookId; otherwise the default
                ' system book is used. Either way the returned name is the physical table placed
                ' directly into the SQL below.
                If ScheduleConfigInfo IsNot Nothing Then
                    HeaderTable = objMaestra.GetHeaderTableName(ScheduleConfigInfo.BookId)
                    Dim ScheduleCode As String = ScheduleConfigInfo.Code
                Else
                    HeaderTable = objMaestra.GetHeaderTableName("Agenda_Sistema")
                End If
                If Not String.IsNullOrEmpty(HeaderTable) Then
                    ' Id is a Long formatted straight into the statement without quotes. For
                    ' example, Id 15 gives SELECT * FROM <table> WHERE ID=15.
                    Dim dt As DataTable = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}={2}", HeaderTable, "ID", Id), Me.ConnectionString)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Dim dr As DataRow
                        ' ID is the key, so at most one row is expected and only the first is
                        ' mapped. A missing or empty result leaves resultado as Nothing.
                        dr = dt.Rows(0)
                        resultado = Me.GetEntityObject(dr)
                    End If
                End If

            Catch ex As Exception
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                Throw ex
            End Try

            Return resultado

        End Function

        ''' <summary>
        ''' Builds an entity from a row that must carry every column read below. A row lacking any
        ''' of them makes Row.Item throw an ArgumentException, which is logged and rethrown.
        ''' Nullable date and numeric columns are copied only when not DBNull, so NULL leaves the
        ''' entity's default value. Text columns go through ToString.Trim instead.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_ScheduleAppointmentInfo

            Try
                Dim Resultado As New CLS_ScheduleAppointmentInfo

                If Row IsNot Nothing Then

                    With Resultado
                        If Not IsDBNull(Row.Item("ID")) Then
                            .Id = Row.Item("ID")
                        End If
                        If Not IsDBNull(Row.Item("F_Creacion")) Then
                            .CreationDate = Row.Item("F_Creacion")
                        End If
                        ' Text columns need no DBNull guard because DBNull.Value.ToString is an
                        ' empty string. A NULL ACTIVIDAD_TIPO therefore becomes an empty string,
                        ' never Nothing, and surrounding spaces are trimmed.
                        .ActivityTypeName = Row.Item("ACTIVIDAD_TIPO").ToString.Trim
                        .AssignedUser = Row.Item("USUARIO_ASIGNADO").ToString.Trim
                        If Not IsDBNull(Row.Item("F_Cancelacion")) Then
                            .CancelationDate = Row.Item("F_Cancelacion")
                        End If
                        .Comment = Row.Item("COMENTARIO").ToString.Trim
                        If Not IsDBNull(Row.Item("FECHA_FIN")) Then
                            .EndDate = Row.Item("FECHA_FIN")
                        End If
                        If Not IsDBNull(Row.Item("FECHA_ESTIMADA")) Then
                            .EstimatedDate = Row.Item("FECHA_ESTIMADA")
                        End If
                        .Help1 = Row.Item("AYUDA1").ToString.Trim
                        If Not IsDBNull(Row.Item("AYUDA1_ID")) Then
                            .HelpId1 = Row.Item("AYUDA1_ID")
                        End If
                        .Help2 = Row.Item("AYUDA2").ToString.Trim
                        If Not IsDBNull(Row.Item("AYUDA2_ID")) Then
                            .HelpId2 = Row.Item("AYUDA2_ID")
                        End If
                        .Help3 = Row.Item("AYUDA3").ToString.Trim
                        If Not IsDBNull(Row.Item("AYUDA3_ID")) Then
                            .HelpId3 = Row.Item("AYUDA3_ID")
                        End If
                        ' ALTA_PRIORIDAD is kept as trimmed text rather than converted to a
                        ' Boolean, so callers compare against whatever values the column stores.
                        .HighPriority = Row.Item("ALTA_PRIORIDAD").ToString.Trim
                        If Not IsDBNull(Row.Item("F_Modificacion")) Then
                            .ModificationDate = Row.Item("F_Modificacion")
                        End If
                        If Not IsDBNull(Row.Item("F_PROGRAMADA")) Then
                            .OriginalDate = Row.Item("F_PROGRAMADA")
                        End If
                        If Not IsDBNull(Row.Item("F_Reprogramacion")) Then
                            .ReprogDate = Row.Item("F_Reprogramacion")
                        End If
                        If Not IsDBNull(Row.Item("FECHA_INICIO")) Then
                            .StartDate = Row.Item("FECHA_INICIO")
                        End If
                        If Not IsDBNull(Row.Item("HORA_INICIO")) Then
                            .StartHour = Row.Item("HORA_INICIO")
                        End If
                        If Not IsDBNull(Row.Item("MINUTO_INICIO")) Then
                            .StartMinute = Row.Item("MINUTO_INICIO")
                        End If
                        If Not IsDBNull(Row.Item("ESTADO")) Then
                            ' The stored number is cast to the eStatus enum without range
                            ' checking. A value that matches no enum member still converts and is
                            ' kept as that number.
                            .StatusId = CType(Row.Item("ESTADO"), CLS_ScheduleAppointmentInfo.eStatus)
                        End If
                        .SubActivityTypeName = Row.Item("SUBACTIVIDAD_TIPO").ToString.Trim
                        .Supervisor = Row.Item("SUPERVISOR").ToString.Trim
                        ' NU_AGENDA becomes ScheduleConfigCode. This is the code that the write
                        ' methods send back and that FindBy, GetSimpleReport and the count query
                        ' filter on.
                        .ScheduleConfigCode = Row.Item("NU_AGENDA").ToString.Trim
                        ' ENTERADO is read twice. Here it acts as a flag, and only the exact value
                        ' 1 sets Notify to True; 0, any other number or NULL leaves Notify at its
                        ' default. Further down it is also stored as raw text in Enterado.
                        ' Example: a stored 1 gives Notify True and Enterado "1", while NULL gives
                        ' an empty Enterado.
                        If Not IsDBNull(Row.Item("ENTERADO")) Then
                            If Row.Item("ENTERADO") = 1 Then
                                .Notify = True
                            End If
                        End If
                        .Resultado = Row.Item("RESULTADO").ToString.Trim
                        .Meta = Row.Item("META").ToString.Trim
                        .Supervisor2 = Row.Item("SUPERVISOR2").ToString.Trim
                        .AsignadoPor = Row.Item("ASIGNADO_POR").ToString.Trim
                        .Enterado = Row.Item("ENTERADO").ToString.Trim
                        If Not IsDBNull(Row.Item("TODO_EL_DIA")) Then
                            If Row.Item("TODO_EL_DIA") = 1 Then
                                .AllDay = True
                            End If
                        End If
                        .Location = Row.Item("LUGAR").ToString.Trim
                        ' The percentage is assigned from its trimmed text, relying on VB's
                        ' implicit conversion if the property is not a String.
                        If Not IsDBNull(Row.Item("PORCENTAJE_COMPLETADO")) Then
                            .PercentComplete = Row.Item("PORCENTAJE_COMPLETADO").ToString.Trim
                        End If
                        .ReminderInfo = Row.Item("RECORDATORIO").ToString.Trim
                        If Not IsDBNull(Row.Item("TIPO")) Then
                            .Type = Row.Item("TIPO").ToString.Trim
                        End If
                    End With
                Else
                    ' A Nothing row is rejected instead of producing an empty entity. The throw is
                    ' caught by the handler just below, logged and rethrown.
                    Throw New Exception("El parametro Row no puede estar vacio")
                End If

                Return Resultado
            Catch ex As Exception
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                Throw ex
            End Try

        End Function

        Public Function Insert(ByVal SchedulaAppointmentInfo As CLS_ScheduleAppointmentInfo) As Integer

            Try

                Dim ListadoValores As New List(Of CLS_FieldValues)

                With SchedulaAppointmentInfo

                    ' An explicit code already on the entity wins. The configuration's Code is
                    ' used only when the entity's code is Nothing or empty, and it is assigned
                    ' onto the parameter itself.
                    If ScheduleConfigInfo IsNot Nothing Then
                        If String.IsNullOrEmpty(.ScheduleConfigCode) Then
                            .ScheduleConfigCode = ScheduleConfigInfo.Code
                        End If
                    End If

                    ListadoValores.Add(New CLS_FieldValues("ACTIVIDAD_TIPO", .ActivityTypeName, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("USUARIO_ASIGNADO", .AssignedUser, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("COMENTARIO", .Comment, ModEnums.FieldType.Texto))
                    ' Dates are sent only when later than 1 January 1901, so an unset Date (the
                    ' type's default, year 1) is left out of the column list rather than stored.
                    ' Example: a StartDate that was never assigned fails the test and FECHA_INICIO
                    ' is not sent at all.
                    If .EstimatedDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("FECHA_ESTIMADA", .EstimatedDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("AYUDA1", .Help1, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA1_ID", .HelpId1, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA2", .Help2, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA2_ID", .HelpId2, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA3", .Help3, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA3_ID", .HelpId3, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("ALTA_PRIORIDAD", .HighPriority, ModEnums.FieldType.Texto))
                    If .ModificationDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Modificacion", .ModificationDate, ModEnums.FieldType.Fecha))
                    End If
                    If .OriginalDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_PROGRAMADA", .OriginalDate, ModEnums.FieldType.Fecha))
                    End If
                    If .StartDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("FECHA_INICIO", .StartDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("HORA_INICIO", .StartHour, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("MINUTO_INICIO", .StartMinute, ModEnums.FieldType.Texto))
                    ' StatusId is sent as the enum's underlying number, which GetEntityObject
                    ' casts back to eStatus on read.
                    ListadoValores.Add(New CLS_FieldValues("ESTADO", .StatusId, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("SUBACTIVIDAD_TIPO", .SubActivityTypeName, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("SUPERVISOR", .Supervisor, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("NU_AGENDA", .ScheduleConfigCode, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("RESULTADO", .Resultado, ModEnums.FieldType.Texto))
                    ' The spare TEXTO1 and NUMERICO1 through NUMERICO6 columns receive an empty
                    ' string on every insert and update. How an empty value ends up in a numeric
                    ' column is decided by Functions.InsertinBook or UpdateinBook.
                    ListadoValores.Add(New CLS_FieldValues("TEXTO1", "", ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO1", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO2", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO3", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO4", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO5", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO6", "", ModEnums.FieldType.Numero))
                    ' Notify is stored as 1 or 0, the exact encoding GetEntityObject expects when
                    ' it sets Notify only for 1. IIf evaluates both branches and returns Object,
                    ' which is harmless here because both branches are constants.
                    ListadoValores.Add(New CLS_FieldValues("ENTERADO", IIf(.Notify, 1, 0), ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("META", .Meta, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("SUPERVISOR2", .Supervisor2, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("ASIGNADO_POR", .AsignadoPor, ModEnums.FieldType.Texto))

                    ' The book handed to InsertinBook follows ScheduleConfigInfo the same way the
                    ' read methods do, so new rows land in the table those methods query.
                    If ScheduleConfigInfo Is Nothing Then
                        Return Functions.InsertinBook("Agenda_Sistema", ListadoValores, Nothing, ConnectionString)
                    Else
                        Return Functions.InsertinBook(ScheduleConfigInfo.BookId, ListadoValores, Nothing, ConnectionString)
                    End If

                End With

            Catch ex As Exception
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Rewrites an existing appointment identified by its Id. It builds the same column list as
        ''' Insert plus ID, F_Cancelacion, FECHA_FIN and F_Reprogramacion, and passes .Id separately
        ''' to Functions.UpdateinBook as the row to change. Errors are logged and turned into a
        ''' return value of -1 instead of an exception, so callers must test for -1.
        ''' </summary>
        Public Function Update(ByVal ScheduleAppointmentInfo As CLS_ScheduleAppointmentInfo) As Long

            Try

                Dim ListadoValores As New List(Of CLS_FieldValues)

                With ScheduleAppointmentInfo

                    If ScheduleConfigInfo IsNot Nothing Then
                        If String.IsNullOrEmpty(.ScheduleConfigCode) Then
                            .ScheduleConfigCode = ScheduleConfigInfo.Code
                        End If
                    End If

                    ' ID is written with its own current value, so the key stays unchanged.
                    ' DeleteAppointment uses this same column to negate the key.
                    ListadoValores.Add(New CLS_FieldValues("ID", .Id, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("ACTIVIDAD_TIPO", .ActivityTypeName, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("USUARIO_ASIGNADO", .AssignedUser, ModEnums.FieldType.Texto))
                    ' As in Insert, optional dates are added only when after 1901. An unset date
                    ' is therefore omitted from the update list rather than sent as the year-1
                    ' default.
                    If .CancelationDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Cancelacion", .CancelationDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("COMENTARIO", .Comment, ModEnums.FieldType.Texto))
                    If .EndDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("FECHA_FIN", .EndDate, ModEnums.FieldType.Fecha))
                    End If
                    If .EstimatedDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("FECHA_ESTIMADA", .EstimatedDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("AYUDA1", .Help1, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA1_ID", .HelpId1, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA2", .Help2, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA2_ID", .HelpId2, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA3", .Help3, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA3_ID", .HelpId3, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("ALTA_PRIORIDAD", .HighPriority, ModEnums.FieldType.Texto))
                    If .ModificationDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Modificacion", .ModificationDate, ModEnums.FieldType.Fecha))
                    End If
                    If .ReprogDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Reprogramacion", .ReprogDate, ModEnums.FieldType.Fecha))
                    End If
                    ' FECHA_INICIO has no date guard here, unlike in Insert, so an unset StartDate
                    ' is sent as the Date default value.
                    ListadoValores.Add(New CLS_FieldValues("FECHA_INICIO", .StartDate, ModEnums.FieldType.Fecha))
                    ListadoValores.Add(New CLS_FieldValues("HORA_INICIO", .StartHour, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("MINUTO_INICIO", .StartMinute, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("ESTADO", .StatusId, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("SUBACTIVIDAD_TIPO", .SubActivityTypeName, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("SUPERVISOR", .Supervisor, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("NU_AGENDA", .ScheduleConfigCode, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("RESULTADO", .Resultado, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("TEXTO1", "", ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO1", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO2", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO3", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO4", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO5", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO6", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("ENTERADO", IIf(.Notify, 1, 0), ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("META", .Meta, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("SUPERVISOR2", .Supervisor2, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("ASIGNADO_POR", .AsignadoPor, ModEnums.FieldType.Texto))

                    If ScheduleConfigInfo Is Nothing Then
                        Return Functions.UpdateinBook("Agenda_Sistema", ListadoValores, Nothing, .Id, ConnectionString)
                    Else
                        Return Functions.UpdateinBook(ScheduleConfigInfo.BookId, ListadoValores, Nothing, .Id, ConnectionString)
                    End If

                End With

            Catch ex As Exception
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                ' Returning -1 is the only failure signal; the message goes to the console and the
                ' exception is discarded.
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Query by example. Every property of the argument that differs from a freshly constructed
        ''' CLS_ScheduleAppointmentInfo becomes an equality condition, and the conditions are joined
        ''' with AND. A final NU_AGENDA LIKE condition limits the search to the current schedule
        ''' code. Returns a list of mapped rows, or Nothing (not an empty list) when nothing
        ''' matches.
        ''' </summary>
        Public Function FindBy(ScheduleAppointment As CLS_ScheduleAppointmentInfo) As List(Of CLS_ScheduleAppointmentInfo)
            Dim Resultado As List(Of CLS_ScheduleAppointmentInfo) = Nothing
            Try
                If ScheduleAppointment IsNot Nothing Then
                    Dim objMaestra As New CLS_MAESTRA
                    objMaestra.ConnectionString = Me.ConnectionString
                    Dim HeaderTable As String
                    ' With no configuration, the code filter uses the book name Agenda_Sistema
                    ' itself as the NU_AGENDA value.
                    Dim ScheduleCode As String = String.Empty
                    If ScheduleConfigInfo IsNot Nothing Then
                        HeaderTable = objMaestra.GetHeaderTableName(ScheduleConfigInfo.BookId)
                        ScheduleCode = ScheduleConfigInfo.Code
                    Else
                        HeaderTable = objMaestra.GetHeaderTableName("Agenda_Sistema")
                        ScheduleCode = "Agenda_Sistema"
                    End If
                    If Not String.IsNullOrEmpty(HeaderTable) Then
                        ' A default entity serves as the template of unset values. Any property
                        ' still equal to its default is left out of the filter, so a default value
                        ' itself can never be searched for. Example: setting only AssignedUser to
                        ' user1 yields USUARIO_ASIGNADO = 'user1' AND NU_AGENDA LIKE '<code>'.
                        Dim FieldsToSearch As New CLS_ScheduleAppointmentInfo
                        Dim strWhere As New StringBuilder
                        With FieldsToSearch
                            ' Text fields are compared to the template trimmed and
                            ' case-insensitively. The condition, however, uses the caller's
                            ' original untrimmed value passed through sqlEscape, so any
                            ' surrounding spaces reach the SQL equality.
                            If ScheduleAppointment.ActivityTypeName.Trim.ToUpper <> .ActivityTypeName.Trim.ToUpper Then
                                ' The AND separator is added only when an earlier condition
                                ' exists, which keeps the clause from starting with AND.
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "ACTIVIDAD_TIPO", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.ActivityTypeName)))
                            End If
                            If ScheduleAppointment.AssignedUser.Trim.ToUpper <> .AssignedUser.Trim.ToUpper Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "USUARIO_ASIGNADO", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.AssignedUser)))
                            End If
                            If ScheduleAppointment.CancelationDate <> .CancelationDate Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                ' Dates are placed inside quotes using Date's default string
                                ' conversion, which follows the current culture. The database must
                                ' be able to parse that text for these conditions to match stored
                                ' values.
                                strWhere.Append(String.Format("{0} = '{1}'", "F_Cancelacion", ScheduleAppointment.CancelationDate))
                            End If
                            If ScheduleAppointment.Comment.Trim.ToUpper <> .Comment.Trim.ToUpper Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "COMENTARIO", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.Comment)))
                            End If
                            If ScheduleAppointment.EndDate <> .EndDate Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "FECHA_FIN", ScheduleAppointment.EndDate))
                            End If
                            If ScheduleAppointment.EstimatedDate <> .EstimatedDate Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "FECHA_ESTIMADA", ScheduleAppointment.EstimatedDate))
                            End If
                            If ScheduleAppointment.Help1.Trim.ToUpper <> .Help1.Trim.ToUpper Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "AYUDA1", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.Help1)))
                            End If
                            If ScheduleAppointment.HelpId1 <> .HelpId1 Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "AYUDA1_ID", ScheduleAppointment.HelpId1))
                            End If
                            If ScheduleAppointment.Help2.Trim.ToUpper <> .Help2.Trim.ToUpper Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "AYUDA2", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.Help2)))
                            End If
                            If ScheduleAppointment.HelpId2 <> .HelpId2 Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "AYUDA2_ID", ScheduleAppointment.HelpId2))
                            End If
                            If ScheduleAppointment.Help3.Trim.ToUpper <> .Help3.Trim.ToUpper Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "AYUDA3", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.Help3)))
                            End If
                            If ScheduleAppointment.HelpId3 <> .HelpId3 Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "AYUDA3_ID", ScheduleAppointment.HelpId3))
                            End If
                            If ScheduleAppointment.HighPriority.Trim.ToUpper <> .HighPriority.Trim.ToUpper Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "ALTA_PRIORIDAD", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.HighPriority)))
                            End If
                            ' ID is the only condition written without quotes, as a bare number.
                            If ScheduleAppointment.Id <> .Id Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0}={1}", "ID", ScheduleAppointment.Id))
                            End If
                            If ScheduleAppointment.ModificationDate <> .ModificationDate Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "F_Modificacion", ScheduleAppointment.ModificationDate))
                            End If
                            If ScheduleAppointment.OriginalDate <> .OriginalDate Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "F_PROGRAMADA", ScheduleAppointment.OriginalDate))
                            End If
                            If ScheduleAppointment.ReprogDate <> .ReprogDate Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "F_Reprogramacion", ScheduleAppointment.ReprogDate))
                            End If
                            If ScheduleAppointment.StartDate <> .StartDate Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "FECHA_INICIO", ScheduleAppointment.StartDate))
                            End If
                            If ScheduleAppointment.StartHour <> .StartHour Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "HORA_INICIO", ScheduleAppointment.StartHour))
                            End If
                            If ScheduleAppointment.StartMinute <> .StartMinute Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "MINUTO_INICIO", ScheduleAppointment.StartMinute))
                            End If
                            If ScheduleAppointment.StatusId <> .StatusId Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "ESTADO", ScheduleAppointment.StatusId))
                            End If
                            If ScheduleAppointment.SubActivityTypeName.Trim.ToUpper <> .SubActivityTypeName.Trim.ToUpper Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "SUBACTIVIDAD_TIPO", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.SubActivityTypeName)))
                            End If
                            If ScheduleAppointment.Supervisor.Trim.ToUpper <> .Supervisor.Trim.ToUpper Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "SUPERVISOR", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.Supervisor)))
                            End If
                            ' The schedule code is compared with String.Compare ignoring case but
                            ' without trimming, unlike the other text fields.
                            If String.Compare(ScheduleAppointment.ScheduleConfigCode, .ScheduleConfigCode, True) <> 0 Then
                                If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                                strWhere.Append(String.Format("{0} = '{1}'", "NU_AGENDA", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleAppointment.ScheduleConfigCode)))
                            End If
                            FieldsToSearch = Nothing
                            ' This code condition is always appended. Even an argument with no set
                            ' fields therefore produces a valid WHERE clause, which returns every
                            ' appointment carrying the current schedule code.
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(" AND ")
                            strWhere.Append(String.Format("{1} LIKE '{2}'", "ID", "NU_AGENDA", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleCode)))
                            Dim dt As DataTable = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1}", HeaderTable, strWhere.ToString), Me.ConnectionString)
                            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                Resultado = New List(Of CLS_ScheduleAppointmentInfo)
                                For Each dr As DataRow In dt.Rows
                                    ' Each row goes through GetEntityObject(DataRow), so the
                                    ' header table must carry every column that method reads.
                                    Resultado.Add(Me.GetEntityObject(dr))
                                Next
                            End If
                        End With
                    Else
                        ' Raised when the book's table name cannot be resolved. The message names
                        ' Agenda_Sistema whichever book was configured, and like the null-argument
                        ' error below, it is caught by the handler and rethrown wrapped.
                        Throw New Exception(String.Format("No fue posible encontrar el libro {0}", "Agenda_Sistema"))
                    End If
                Else
                    Throw New Exception("El objeto CLS_ScheduleAppointmentInfo es nulo")
                End If
            Catch ex As Exception
                ' All errors, including the two thrown above, are rethrown as a new Exception
                ' whose message is prefixed with "Error: ". The original exception type and stack
                ' trace are not carried along.
                Dim msg As String = String.Format("Error: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return Resultado
        End Function

#End Region
        ''' <summary>
        ''' Returns the raw DataTable of header rows for the current schedule, narrowed by an
        ''' optional SQL condition from the caller. PredefinedFilter is inserted verbatim as the
        ''' start of the WHERE clause, so it must be a complete boolean expression with its own
        ''' quoting. The schedule-code restriction is ANDed after it. There is no try/catch here, so
        ''' lookup and database errors reach the caller unchanged.
        ''' </summary>
        Public Function GetSimpleReport(PredefinedFilter As String) As DataTable
            Dim Resultado As DataTable = Nothing
            Dim objMaestra As New CLS_MAESTRA
            objMaestra.ConnectionString = Me.ConnectionString
            Dim HeaderTable As String
            Dim ScheduleCode As String
            If ScheduleConfigInfo IsNot Nothing Then
                HeaderTable = objMaestra.GetHeaderTableName(ScheduleConfigInfo.BookId)
                ScheduleCode = ScheduleConfigInfo.Code
            Else
                HeaderTable = objMaestra.GetHeaderTableName("Agenda_Sistema")
                ScheduleCode = "Agenda_Sistema"
            End If
            If Not String.IsNullOrEmpty(HeaderTable) Then
                Dim WhereClause As New Text.StringBuilder
                If Not String.IsNullOrEmpty(PredefinedFilter) Then WhereClause.Append(PredefinedFilter)
                ' AND binds tighter than OR, so the caller should wrap a filter containing OR in
                ' parentheses. Otherwise A OR B becomes A OR B AND NU_AGENDA LIKE ..., and rows
                ' matching A escape the schedule restriction. Example: filter ESTADO=1 gives
                ' SELECT * FROM <table> WHERE ESTADO=1 AND NU_AGENDA LIKE '<code>', while an empty
                ' filter leaves only the code condition.
                If Not String.IsNullOrEmpty(WhereClause.ToString.Trim) Then WhereClause.Append(" AND ")
                WhereClause.Append(String.Format("{0} LIKE '{1}'", "NU_AGENDA", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleCode)))
                Dim Query As New Text.StringBuilder
                Query.Append(String.Format("SELECT * FROM {0} ", HeaderTable))
                Query.Append(String.Format("WHERE {0}", WhereClause))
                Resultado = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(Query.ToString, Me.ConnectionString)
            Else
                ' Raised only when the header table name is empty. The message names the default
                ' book even when a configured book was being looked up.
                Throw New Exception("No fue posible encontrar el libro Agenda_Sistema")
            End If

            Return Resultado
        End Function

        ''' <summary>
        ''' Counts overdue, unacknowledged activities: rows whose FECHA_INICIO falls before the day
        ''' of ReferenceDate, whose ESTADO is not 2 and whose ENTERADO is 0. The ScheduleConfigInfo
        ''' parameter shadows the class property, so the argument, not the instance configuration,
        ''' picks the book and code. A public schedule is counted for everyone; otherwise only rows
        ''' where UserLogin is the assigned user or the supervisor count.
        ''' </summary>
        Public Function GetExpiredActivitiesNumber(ScheduleConfigInfo As CLS_ScheduleConfigInfo, UserLogin As String, ReferenceDate As Date) As Integer
            Dim objMaestra As New CLS_MAESTRA
            objMaestra.ConnectionString = Me.ConnectionString
            Dim HeaderTable As String
            Dim ScheduleCode As String = String.Empty
            If ScheduleConfigInfo IsNot Nothing Then
                HeaderTable = objMaestra.GetHeaderTableName(ScheduleConfigInfo.BookId)
                ScheduleCode = ScheduleConfigInfo.Code
            Else
                HeaderTable = objMaestra.GetHeaderTableName("Agenda_Sistema")
                ScheduleCode = "Agenda_Sistema"
            End If
            ' Only the table part of the statement is built here; one of the two WHERE clauses
            ' below is appended to the same string.
            Dim strWhere As String = String.Format("SELECT COUNT(ID) FROM {0} ", HeaderTable)
            ' A Nothing argument cannot be public, so it falls into the per-user branch against
            ' the Agenda_Sistema book.
            If ScheduleConfigInfo IsNot Nothing AndAlso ScheduleConfigInfo.IsPublic Then
                ' ReferenceDate is reduced to its date part. A reference at 15:00 on some day
                ' compares against midnight of that day, so activities starting earlier that same
                ' day are not yet counted. FECHA_INICIO is converted with SQL Server style 101
                ' (month/day/year). Format substitutes the current culture's date separator for
                ' each slash.
                strWhere += String.Format("WHERE CONVERT(datetime,FECHA_INICIO, 101)<'{0}' AND {1} like '{2}' AND ESTADO<>2 AND ENTERADO=0",
                                          Format(ReferenceDate, "MM/dd/yyyy"), "NU_AGENDA", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleCode))
            Else
                ' In this branch the login fills both the USUARIO_ASIGNADO and SUPERVISOR tests.
                ' The parentheses keep that OR from escaping the date, code and status conditions.
                strWhere += String.Format("WHERE CONVERT(datetime,FECHA_INICIO, 101)<'{1}' AND {2} like '{3}' AND ESTADO<>2 AND ((USUARIO_ASIGNADO LIKE '{0}' OR SUPERVISOR LIKE '{0}') AND ENTERADO=0)",
                                          LORVAVEX.PROCNASA.Funciones.sqlEscape(UserLogin), Format(ReferenceDate, "MM/dd/yyyy"), "NU_AGENDA", LORVAVEX.PROCNASA.Funciones.sqlEscape(ScheduleCode))
            End If

            Dim ExpiredActivitiesNumber As Integer
            ' COUNT returns a single value, which is normally the result here. If the helper
            ' returns Nothing, the check leaves the count at its initial 0.
            Dim resultado As Object = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(strWhere, Me.ConnectionString)
            If resultado IsNot Nothing Then ExpiredActivitiesNumber = CType(resultado, Integer)

            Return ExpiredActivitiesNumber
        End Function

#Region "Agenda_Sistema"

        Public Function InsertAppointment(ByVal SchedulaAppointmentInfo As CLS_ScheduleAppointmentInfo) As Integer

            Try

                Dim ListadoValores As New List(Of CLS_FieldValues)

                With SchedulaAppointmentInfo

                    If ScheduleConfigInfo IsNot Nothing Then
                        If String.IsNullOrEmpty(.ScheduleConfigCode) Then
                            .ScheduleConfigCode = ScheduleConfigInfo.Code
                        End If
                    End If

                    ListadoValores.Add(New CLS_FieldValues("ACTIVIDAD_TIPO", .ActivityTypeName, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("USUARIO_ASIGNADO", .AssignedUser, ModEnums.FieldType.Texto))
                    ' These three dates use a different guard from the others. They are skipped
                    ' only when equal to the Date default (year 1 at midnight), so any other value
                    ' is written, even one before 1901. The remaining dates keep the 1901
                    ' threshold.
                    If .CancelationDate <> New Date(1, 1, 1, 0, 0, 0) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Cancelacion", .CancelationDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("COMENTARIO", .Comment, ModEnums.FieldType.Texto))
                    If .EndDate <> New Date(1, 1, 1, 0, 0, 0) Then
                        ListadoValores.Add(New CLS_FieldValues("FECHA_FIN", .EndDate, ModEnums.FieldType.Fecha))
                    End If
                    If .EstimatedDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("FECHA_ESTIMADA", .EstimatedDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("AYUDA1", .Help1, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA1_ID", .HelpId1, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA2", .Help2, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA2_ID", .HelpId2, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA3", .Help3, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA3_ID", .HelpId3, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("ALTA_PRIORIDAD", .HighPriority, ModEnums.FieldType.Texto))
                    If .ModificationDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Modificacion", .ModificationDate, ModEnums.FieldType.Fecha))
                    End If
                    If .OriginalDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_PROGRAMADA", .OriginalDate, ModEnums.FieldType.Fecha))
                    End If
                    If .ReprogDate <> New Date(1, 1, 1, 0, 0, 0) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Reprogramacion", .ReprogDate, ModEnums.FieldType.Fecha))
                    End If
                    If .StartDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("FECHA_INICIO", .StartDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("HORA_INICIO", .StartHour, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("MINUTO_INICIO", .StartMinute, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("ESTADO", .StatusId, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("SUBACTIVIDAD_TIPO", .SubActivityTypeName, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("SUPERVISOR", .Supervisor, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("NU_AGENDA", .ScheduleConfigCode, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("RESULTADO", .Resultado, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("TEXTO1", "", ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO1", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO2", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO3", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO4", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO5", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO6", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("ENTERADO", IIf(.Notify, 1, 0), ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("META", .Meta, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("SUPERVISOR2", .Supervisor2, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("ASIGNADO_POR", .AsignadoPor, ModEnums.FieldType.Texto))
                    ' AllDay is stored as 1 or 0, matching the read side, which sets AllDay only
                    ' for 1.
                    ListadoValores.Add(New CLS_FieldValues("TODO_EL_DIA", IIf(.AllDay, 1, 0), ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("LUGAR", .Location, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("PORCENTAJE_COMPLETADO", .PercentComplete, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("RECORDATORIO", .ReminderInfo, ModEnums.FieldType.Texto))
                    ' TIPO is sent with the numeric field type, while GetEntityObject reads it
                    ' back as trimmed text.
                    ListadoValores.Add(New CLS_FieldValues("TIPO", .Type, ModEnums.FieldType.Numero))

                    If ScheduleConfigInfo Is Nothing Then
                        Return Functions.InsertinBook("Agenda_Sistema", ListadoValores, Nothing, ConnectionString)
                    Else
                        Return Functions.InsertinBook(ScheduleConfigInfo.BookId, ListadoValores, Nothing, ConnectionString)
                    End If

                End With

            Catch ex As Exception
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                Throw ex
            End Try

        End Function

        Public Function UpdateAppointment(ScheduleAppointmentInfo As CLS_ScheduleAppointmentInfo) As Long
            Try
                Dim ListadoValores As New List(Of CLS_FieldValues)
                With ScheduleAppointmentInfo

                    If ScheduleConfigInfo IsNot Nothing Then
                        If String.IsNullOrEmpty(.ScheduleConfigCode) Then
                            .ScheduleConfigCode = ScheduleConfigInfo.Code
                        End If
                    End If

                    ListadoValores.Add(New CLS_FieldValues("ID", .Id, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("ACTIVIDAD_TIPO", .ActivityTypeName, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("USUARIO_ASIGNADO", .AssignedUser, ModEnums.FieldType.Texto))
                    ' Here the cancellation, end and reprogramming dates use the 1901 threshold,
                    ' not InsertAppointment's year-1 check. A date before 1901 is therefore
                    ' written on insert but omitted on update.
                    If .CancelationDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Cancelacion", .CancelationDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("COMENTARIO", .Comment, ModEnums.FieldType.Texto))
                    If .EndDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("FECHA_FIN", .EndDate, ModEnums.FieldType.Fecha))
                    End If
                    If .EstimatedDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("FECHA_ESTIMADA", .EstimatedDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("AYUDA1", .Help1, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA1_ID", .HelpId1, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA2", .Help2, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA2_ID", .HelpId2, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA3", .Help3, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("AYUDA3_ID", .HelpId3, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("ALTA_PRIORIDAD", .HighPriority, ModEnums.FieldType.Texto))
                    If .ModificationDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Modificacion", .ModificationDate, ModEnums.FieldType.Fecha))
                    End If
                    If .ReprogDate > New Date(1901, 1, 1) Then
                        ListadoValores.Add(New CLS_FieldValues("F_Reprogramacion", .ReprogDate, ModEnums.FieldType.Fecha))
                    End If
                    ListadoValores.Add(New CLS_FieldValues("FECHA_INICIO", .StartDate, ModEnums.FieldType.Fecha))
                    ListadoValores.Add(New CLS_FieldValues("HORA_INICIO", .StartHour, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("MINUTO_INICIO", .StartMinute, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("ESTADO", .StatusId, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("SUBACTIVIDAD_TIPO", .SubActivityTypeName, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("SUPERVISOR", .Supervisor, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("NU_AGENDA", .ScheduleConfigCode, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("RESULTADO", .Resultado, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("TEXTO1", "", ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO1", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO2", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO3", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO4", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO5", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("NUMERICO6", "", ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("ENTERADO", IIf(.Notify, 1, 0), ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("META", .Meta, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("SUPERVISOR2", .Supervisor2, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("ASIGNADO_POR", .AsignadoPor, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("TODO_EL_DIA", IIf(.AllDay, 1, 0), ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("LUGAR", .Location, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("PORCENTAJE_COMPLETADO", .PercentComplete, ModEnums.FieldType.Numero))
                    ListadoValores.Add(New CLS_FieldValues("RECORDATORIO", .ReminderInfo, ModEnums.FieldType.Texto))
                    ListadoValores.Add(New CLS_FieldValues("TIPO", .Type, ModEnums.FieldType.Numero))

                    If ScheduleConfigInfo Is Nothing Then
                        Return Functions.UpdateinBook("Agenda_Sistema", ListadoValores, Nothing, .Id, ConnectionString)
                    Else
                        Return Functions.UpdateinBook(ScheduleConfigInfo.BookId, ListadoValores, Nothing, .Id, ConnectionString)
                    End If

                End With
            Catch ex As Exception
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                ' -1 is the only failure signal; the exception message is printed to the console
                ' and then discarded.
                Return -1
            End Try

        End Function

        ''' <summary>
        ''' Permite eliminar logicamente un registro de la tabla únicamente.
        ''' </summary>
        ''' <param name="Id">Identificador único de la cita que se va a eliminar.</param>
        Public Function DeleteAppointment(Id As Integer) As Long
            ' Only the ID column is sent, so no other field changes. The row is addressed by the
            ' original Id, and its key is overwritten with the negated value. Example: Id 42 makes
            ' the stored ID -42, so GetEntityObject(42) and FindBy with Id 42 no longer find it,
            ' yet the row stays in the table. Errors give -1.
            Try
                Dim ListadoValores As New List(Of CLS_FieldValues)
                ' Negating 0 yields 0, so Id 0 writes back the same key and the row is not marked.
                ListadoValores.Add(New CLS_FieldValues("ID", -Id, ModEnums.FieldType.Numero))
                If ScheduleConfigInfo Is Nothing Then
                    Return Functions.UpdateinBook("Agenda_Sistema", ListadoValores, Nothing, Id, ConnectionString)
                Else
                    Return Functions.UpdateinBook(ScheduleConfigInfo.BookId, ListadoValores, Nothing, Id, ConnectionString)
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format("Error: {0}", ex.Message))
                Return -1
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Collects, across several schedule books, the appointments where UserLogin is the
        ''' assigned user or the supervisor, joined to their parent entry in the Agenda_Sistema
        ''' book. One SELECT is built per configuration, and the pieces are combined with UNION into
        ''' a single statement run once. Returns Nothing for a missing or empty configuration list
        ''' or an empty login.
        ''' </summary>
        Public Function GetAppointments(ByVal UserLogin As String, ByVal SchedulesConfig As List(Of CLS_ScheduleConfigInfo)) As DataTable
            Dim Resultado As DataTable = Nothing
            Try
                If SchedulesConfig Is Nothing OrElse SchedulesConfig.Count <= 0 Then
                    Return Nothing
                End If
                If UserLogin Is Nothing OrElse String.IsNullOrEmpty(UserLogin) Then
                    Return Nothing
                End If
                Dim objMaestra As New CLS_MAESTRA
                Dim item As CLS_ScheduleConfigInfo
                ' The Agenda_Sistema table is resolved once and serves as the joined B side of
                ' every branch.
                Dim HeaderTable As String = objMaestra.GetHeaderTableName("Agenda_Sistema")
                Dim query As String = String.Empty
                For Each item In SchedulesConfig
                    Dim ScheduleConfigHeaderTable As Object = objMaestra.GetHeaderTableName(item.BookId)
                    ' UNION precedes every branch except the first. It merges the branch results
                    ' and removes duplicate rows, and it needs every book's header table to expose
                    ' a compatible column list for A.*.
                    If Not String.IsNullOrEmpty(query) Then
                        query += String.Format(" UNION{0}", vbCr)
                    End If
                    query += String.Format("SELECT A.*{0}", vbCr)
                    ' The status combines both sides: 2 when the parent B is 2, otherwise 2 when
                    ' the child A is 2, otherwise 0. Example: B at 1 and A at 2 gives 2, while B
                    ' at 1 and A at 1 gives 0, so every other status is flattened to 0.
                    query += String.Format(",CASE WHEN B.ESTADO=2 THEN B.ESTADO WHEN A.ESTADO=2 THEN A.ESTADO ELSE 0 END AS ESTADO {0}", vbCr)
                    ' The inner join keeps only rows whose Referencia_ID matches an ID in the
                    ' system agenda table; appointments without such a parent are dropped.
                    query += String.Format("FROM {0} AS A {2}INNER JOIN {1} AS B ON A.[Referencia_ID]=B.[ID] {2}", ScheduleConfigHeaderTable, HeaderTable, vbCr)
                    ' USUARIO_ASIGNADO is matched with equality and SUPERVISOR with LIKE, both
                    ' against the escaped login.
                    query += String.Format("WHERE (A.USUARIO_ASIGNADO='{1}' OR A.SUPERVISOR LIKE '{1}') ",
                                           item.Code, LORVAVEX.PROCNASA.Funciones.sqlEscape(UserLogin))
                Next
                Resultado = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(query, Me.ConnectionString)
            Catch ex As Exception
                ' Errors are rethrown as a plain Exception carrying only the prefixed message.
                Throw New Exception(String.Format("Error: {0}", ex.Message))
            End Try
            Return Resultado
        End Function
#End Region

    End Class
End Namespace
