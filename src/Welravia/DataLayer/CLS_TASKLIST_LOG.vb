' Maps rows of the TASKLIST_LOG table to objects and back, where each instance holds one log
' entry's task list, item and event fields. Insert writes an instance as a new row, and the
' date-keyed constructor fills an instance from an existing row. findBy takes a probe instance,
' turns each field that differs from a freshly constructed default into an AND condition, and
' returns the matching rows as new instances. All three database paths build SQL text and run it
' through SqlHelper with the Welravia connection string from the global config. Errors are written
' to the console instead of being raised, so callers see only -1, an unchanged object or Nothing.
Namespace Welravia.DataLayer
Public Class CLS_TASKLIST_LOG

    Private _TaskList_Id As Integer
    Property TaskList_id As Integer
        Get
            Return _TaskList_Id
        End Get
        Set(value As Integer)
            _TaskList_Id = value
        End Set
    End Property

    ''' <summary>
    ''' String fields start as empty strings rather than Nothing, so findBy can call Trim and
    ''' ToUpper on an unset field, and an empty value there means no filter.
    ''' </summary>
    Private _TaskList_Name As String = String.Empty
    Property TaskList_Name As String
        Get
            Return _TaskList_Name
        End Get
        Set(value As String)
            _TaskList_Name = value
        End Set
    End Property

    Private _Item_Id As Integer
    Property Item_Id As Integer
        Get
            Return _Item_Id
        End Get
        Set(value As Integer)
            _Item_Id = value
        End Set
    End Property

    Private _Item_Desc As String = String.Empty
    Property Item_Desc As String
        Get
            Return _Item_Desc
        End Get
        Set(value As String)
            _Item_Desc = value
        End Set
    End Property

    Private _Item_Order As Integer
    Property Item_Order As Integer
        Get
            Return _Item_Order
        End Get
        Set(value As Integer)
            _Item_Order = value
        End Set
    End Property

    Private _Event_Type As Integer
    Property Event_Type As Integer
        Get
            Return _Event_Type
        End Get
        Set(value As Integer)
            _Event_Type = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Today, which is midnight of the current day. A probe left at this default, or
    ''' set to today's midnight, adds no date condition in findBy.
    ''' </summary>
    Private _Event_Date As Date = Today
    Property Event_Date As Date
        Get
            Return _Event_Date
        End Get
        Set(value As Date)
            _Event_Date = value
        End Set
    End Property

    Private _Event_Desc As String = String.Empty
    Property Event_Desc As String
        Get
            Return _Event_Desc
        End Get
        Set(value As String)
            _Event_Desc = value
        End Set
    End Property

    Private _Event_Result As Integer
    Property Event_Result As Integer
        Get
            Return _Event_Result
        End Get
        Set(value As Integer)
            _Event_Result = value
        End Set
    End Property

    ''' <summary>
    ''' Each new instance reads this from the global Iniciales value. findBy compares against a new
    ''' instance, so a probe whose user equals that value (ignoring case and outer spaces) adds no
    ''' user condition.
    ''' </summary>
    Private _Event_User As String = LORVAVEX.PROCNASA.GLOBAL.gUsuario.Iniciales
    Property Event_User As String
        Get
            Return _Event_User
        End Get
        Set(value As String)
            _Event_User = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default; findBy also builds one of these as the baseline that
    ''' tells set fields from unset ones.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' If no row matches or the query fails, the fields keep their defaults, so TaskList_id stays 0
    ''' rather than taking the argument.
    ''' </summary>
    Public Sub New(TaskList_Id As Integer, Event_Date As Date)
        Load(TaskList_Id, Event_Date)
    End Sub

    ''' <summary>
    ''' The VALUES list has no column names, so its order must match the table's column order. Text
    ''' fields pass through sqlEscape before Quoted, while the date goes to Quoted directly. The
    ''' scalar result is converted with CInt.
    ''' </summary>
    Public Function Insert() As Integer
        Try
            Return CInt(PROCNASA.DataAccess.SqlHelper.ExecuteScalar("INSERT INTO TASKLIST_LOG VALUES (" & _TaskList_Id & "," & Quoted(PROCNASA.Funciones.sqlEscape(_TaskList_Name)) & "," & _Item_Id & "," _
                                                                & Quoted(PROCNASA.Funciones.sqlEscape(_Item_Desc)) & "," & _Item_Order & "," & _Event_Type & "," & Quoted(_Event_Date) & "," _
                                                                & Quoted(PROCNASA.Funciones.sqlEscape(_Event_Desc)) & "," & _Event_Result & "," & Quoted(PROCNASA.Funciones.sqlEscape(_Event_User)) & ")",
                                                                PROCNASA.GLOBAL.CONFIG.WelraviaConnectionString))
        Catch ex As Exception
            ' The exception is only logged, and -1 is the caller's only sign of failure.
            Console.WriteLine("Insert: " & ex.TargetSite.Name & " - " & ex.Message)
            Return -1
        End Try
    End Function

    'Cargar Tarea por ID
    Private Sub Load(TaskListId As Integer, EventDate As Date)
        Try
            ' The date is joined into the text with Visual Basic's default Date-to-String
            ' conversion, so a match depends on the database reading that text as the stored
            ' value, including any time part.
            Dim dtDatos As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM TASKLIST_LOG WHERE TASKLIST_ID = " & TaskListId & " AND EVENT_DATE = '" & EventDate & "'" _
                                                                                     , PROCNASA.GLOBAL.CONFIG.WelraviaConnectionString)
            ' A missing or empty table leaves every field as it was.
            If dtDatos Is Nothing = False Then
                If dtDatos.Rows.Count > 0 Then
                    ' Numeric and date columns are copied only when not DBNull, otherwise the
                    ' default stays. Text columns go through ToString, which turns DBNull into an
                    ' empty string, then Trim. Only the first row is used even if several match.
                    If IsDBNull(dtDatos.Rows(0)("TASKLIST_ID")) = False Then _TaskList_Id = dtDatos.Rows(0)("TASKLIST_ID")
                    _TaskList_Name = dtDatos.Rows(0)("TASKLIST_NAME").ToString.Trim
                    If IsDBNull(dtDatos.Rows(0)("ITEM_ID")) = False Then _Item_Id = dtDatos.Rows(0)("ITEM_ID")
                    _Item_Desc = dtDatos.Rows(0)("ITEM_DESC").ToString.Trim
                    If IsDBNull(dtDatos.Rows(0)("ITEM_ORDER")) = False Then _Item_Order = dtDatos.Rows(0)("ITEM_ORDER")
                    If IsDBNull(dtDatos.Rows(0)("EVENT_TYPE")) = False Then _Event_Type = dtDatos.Rows(0)("EVENT_TYPE")
                    If Not IsDBNull(dtDatos.Rows(0)("EVENT_DATE")) Then _Event_Date = dtDatos.Rows(0)("EVENT_DATE")
                    _Event_Desc = dtDatos.Rows(0)("EVENT_DESC").ToString.Trim
                    If IsDBNull(dtDatos.Rows(0)("EVENT_RESULT")) = False Then _Event_Result = dtDatos.Rows(0)("EVENT_RESULT")
                    _Event_User = dtDatos.Rows(0)("EVENT_USER").ToString.Trim
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("Load : " & ex.TargetSite.Name & " - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the probe is Nothing, when no row matches, or when the query throws. It
    ''' never returns an empty array.
    ''' </summary>
    Public Shared Function findBy(TaskListLog As CLS_TASKLIST_LOG) As CLS_TASKLIST_LOG()
        Dim strFilter As String = String.Empty
        Dim dr As DataRow
        Dim arrTaskListLog() As CLS_TASKLIST_LOG = Nothing
        Dim dtDatos As DataTable
        Dim TaskListLog_EMPTY As CLS_TASKLIST_LOG
        Try
            If TaskListLog Is Nothing = False Then
                ' Defaults differ per field (0, empty string, Today and the global user value), so
                ' comparing against a real instance covers each of them at once.
                TaskListLog_EMPTY = New CLS_TASKLIST_LOG()
                'filtros
                If TaskListLog.Event_Date <> TaskListLog_EMPTY.Event_Date Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "EVENT_DATE = '" & TaskListLog.Event_Date & "'"
                    Else
                        strFilter = strFilter & " AND EVENT_DATE = '" & TaskListLog.Event_Date & "'"
                    End If
                End If
                ' The test ignores case and outer spaces, but the condition uses the untrimmed
                ' value with its quotes doubled. No wildcards are added, so LIKE matches the exact
                ' text unless the caller includes % or _.
                If TaskListLog.Event_Desc.Trim.ToUpper <> TaskListLog_EMPTY.Event_Desc.Trim.ToUpper Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "EVENT_DESC like '" & TaskListLog.Event_Desc.Replace("'", "''") & "'"
                    Else
                        strFilter = strFilter & " AND EVENT_DESC like '" & TaskListLog.Event_Desc.Replace("'", "''") & "'"
                    End If
                End If
                ' Integer fields filter only when non-zero, so a search for a value of 0 is not
                ' possible here.
                If TaskListLog.Event_Result <> TaskListLog_EMPTY.Event_Result Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "EVENT_RESULT = " & TaskListLog.Event_Result
                    Else
                        strFilter = strFilter & " AND EVENT_RESULT = " & TaskListLog.Event_Result
                    End If
                End If
                If TaskListLog.Event_Type <> TaskListLog_EMPTY.Event_Type Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "EVENT_TYPE = " & TaskListLog.Event_Type
                    Else
                        strFilter = strFilter & " AND EVENT_TYPE = " & TaskListLog.Event_Type
                    End If
                End If
                If TaskListLog.Event_User.Trim.ToUpper <> TaskListLog_EMPTY.Event_User.Trim.ToUpper Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "EVENT_USER like '" & TaskListLog.Event_User.Replace("'", "''") & "'"
                    Else
                        strFilter = strFilter & " AND EVENT_USER like '" & TaskListLog.Event_User.Replace("'", "''") & "'"
                    End If
                End If

                If TaskListLog.Item_Desc.Trim.ToUpper <> TaskListLog_EMPTY.Item_Desc.Trim.ToUpper Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "ITEM_DESC like '" & TaskListLog.Item_Desc.Replace("'", "''") & "'"
                    Else
                        strFilter = strFilter & " AND ITEM_DESC like '" & TaskListLog.Item_Desc.Replace("'", "''") & "'"
                    End If
                End If
                If TaskListLog.Item_Id <> TaskListLog_EMPTY.Item_Id Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "ITEM_ID = " & TaskListLog.Item_Id
                    Else
                        strFilter = strFilter & " AND ITEM_ID = " & TaskListLog.Item_Id
                    End If
                End If
                If TaskListLog.Item_Order <> TaskListLog_EMPTY.Item_Order Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "ITEM_ORDER = " & TaskListLog.Item_Order
                    Else
                        strFilter = strFilter & " AND ITEM_ORDER = " & TaskListLog.Item_Order
                    End If
                End If
                If TaskListLog.TaskList_id <> TaskListLog_EMPTY.TaskList_id Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "TASKLIST_ID = " & TaskListLog.TaskList_id
                    Else
                        strFilter = strFilter & " AND TASKLIST_ID = " & TaskListLog.TaskList_id
                    End If
                End If

                If TaskListLog.TaskList_Name.Trim.ToUpper <> TaskListLog_EMPTY.TaskList_Name.Trim.ToUpper Then
                    If strFilter.Trim = String.Empty Then
                        strFilter = strFilter & "TASKLIST_NAME like '" & TaskListLog.TaskList_Name.Replace("'", "''") & "'"
                    Else
                        strFilter = strFilter & " AND TASKLIST_NAME like '" & TaskListLog.TaskList_Name.Replace("'", "''") & "'"
                    End If
                End If

                ' With no conditions the query returns every row of the table.
                If strFilter.Trim <> String.Empty Then strFilter = " WHERE " & strFilter

                ' Rows come back grouped by ascending event type, and newest first within a type.
                ' For example, type 1 rows from both days precede any type 2 row.
                dtDatos = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM TASKLIST_LOG" & strFilter & " ORDER BY EVENT_TYPE ASC,EVENT_DATE DESC",
                                                                     PROCNASA.GLOBAL.CONFIG.WelraviaConnectionString)
                If dtDatos Is Nothing = False Then
                    If dtDatos.Rows.Count > 0 Then
                        ' ReDim to -1 makes a zero-length array. Each row grows it by one, so the
                        ' first row turns length 0 into 1 and is stored at index 0.
                        ReDim arrTaskListLog(-1)
                        For Each dr In dtDatos.Rows
                            ReDim Preserve arrTaskListLog(arrTaskListLog.Length)
                            arrTaskListLog(arrTaskListLog.Length - 1) = New CLS_TASKLIST_LOG
                            With arrTaskListLog(arrTaskListLog.Length - 1)
                                ' The null handling matches Load, but values go through the
                                ' property setters onto a new instance. That instance's Event_User
                                ' already holds the global value before a row overwrites it.
                                If IsDBNull(dr("TASKLIST_ID")) <> True Then .TaskList_id = dr("TASKLIST_ID")
                                .TaskList_Name = dr("TASKLIST_NAME").ToString.Trim
                                If IsDBNull(dr("ITEM_ID")) <> True Then .Item_Id = dr("ITEM_ID")
                                .Item_Desc = dr("ITEM_DESC").ToString.Trim
                                If IsDBNull(dr("ITEM_ORDER")) <> True Then .Item_Order = dr("ITEM_ORDER")
                                If IsDBNull(dr("EVENT_TYPE")) <> True Then .Event_Type = dr("EVENT_TYPE")
                                If IsDBNull(dr("EVENT_DATE")) <> True Then .Event_Date = dr("EVENT_DATE")
                                .Event_Desc = dr("EVENT_DESC").ToString.Trim
                                If IsDBNull(dr("EVENT_RESULT")) <> True Then .Event_Result = dr("EVENT_RESULT")
                                .Event_User = dr("EVENT_USER").ToString.Trim
                            End With
                        Next
                        ' Reached only when at least one row was read. Otherwise execution falls
                        ' to the end of the function, which returns Nothing.
                        Return arrTaskListLog
                    End If
                End If
            Else
                ' A Nothing probe is logged and yields Nothing without querying.
                Console.WriteLine("findBy Source Can't be Nothing")
            End If
        Catch ex As Exception
            ' Any exception, including one raised partway through filling the array, is logged.
            ' The partly built array is discarded and Nothing is returned.
            Console.WriteLine("findBy: " & ex.TargetSite.Name & " - " & ex.Message)
        End Try
    End Function

End Class
End Namespace
