Imports System
Imports System.Text
Imports System.Data
Imports System.Collections.Generic
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace ABCP.DataLayer
    ''' <summary>
    ''' Data access for messages stored in Consfnd_message and for flagged entries in
    ''' CONSFND_CITASAGENDA. Each method builds its SQL text with String.Format, runs it through
    ''' SqlHelper using ConnectionString, and turns message rows into CLS_MessageInfo objects
    ''' through DataRow2Object. On failure, most methods write a prefixed message to the console and
    ''' throw a new Exception built only from that text, so the original exception type and stack
    ''' trace are not kept.
    ''' </summary>
    Public Class CLS_Message

        ''' <summary>
        ''' Passed to every SqlHelper call. It stays Nothing unless the constructor finds a
        ''' configured value or a caller assigns one.
        ''' </summary>
        Public Property ConnectionString As String
        ''' <summary>
        ''' Copies the connection string only when CONFIG exists and its PassConnectionString is
        ''' non-empty. Otherwise the caller must set ConnectionString before calling any query
        ''' method.
        ''' </summary>
        Sub New()
            If CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.PassConnectionString) Then
                ConnectionString = CONFIG.PassConnectionString
            End If
        End Sub


        ''' <summary>
        ''' Counts the messages addressed to UserId whose status is 0, the value MapStringStatus
        ''' reads as Unread. The scalar returned by SqlHelper is converted to Integer implicitly on
        ''' return.
        ''' </summary>
        Public Function GetNewMessageCount(ByVal UserId As Integer) As Integer
            Try
                Dim result = SqlHelper.ExecuteScalar(String.Format("SELECT count(cn.messageid) FROM CONSFND_message cn where cn.status=0 and cn.werecip_id={0}", _
                                                                   UserId), ConnectionString)
                Return result
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetNewMessageCount): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function
        ''' <summary>
        ''' Counts the user's flagged agenda entries with ESTADOID 1 that are still ahead of now:
        ''' either the date is after today, or the date is today and initialhour is at or after the
        ''' current time.
        ''' </summary>
        Public Function GetNewFlagsCount(ByVal UserId As Integer) As Integer
            Try

                ' Builds the current time as HH:mm:ss with every part padded to two digits,
                ' because SQL compares it to initialhour as text. For example, "09:05:03" sorts
                ' before "10:00:00", but an unpadded "9:05:03" would sort after it.
                Dim strTime As String = String.Format("{0}:{1}:{2}", Format(Date.Now.TimeOfDay.Hours, "00"), Format(Date.Now.TimeOfDay.Minutes, "00"), Format(Date.Now.TimeOfDay.Seconds, "00"))
                ' The entry date is the text ANOINICIO-MESINICIO-DIAINICIO compared with
                ' yyyy-MM-dd, so the order is right only when the stored parts are zero-padded the
                ' same way (a month stored as 3 sorts after 10). The join matches on both cronoid
                ' and codigo = cronogroupid.
                Dim result = SqlHelper.ExecuteScalar(String.Format("SELECT COUNT(CC.CITAAGENDAID) FROM CONSFND_CITASAGENDA CC INNER JOIN CONSFND_CRONOSGROUP CS on   (CC.cronoid = CS.cronoid and cc.codigo=cs.cronogroupid) where CC.USUARIOCITAID = {0} AND CC.ESTADOID = 1 AND CC.FLAGGED = 1 AND (((CC.ANOINICIO+'-'+CC.MESINICIO+'-'+CC.DIAINICIO) > '{1}') OR ((CC.ANOINICIO+'-'+CC.MESINICIO+'-'+CC.DIAINICIO) = '{1}' AND cc.initialhour>='{2}'))", _
                                                                   UserId, Format(Date.Now, "yyyy-MM-dd"), _
                                                                   strTime), ConnectionString)
                Return result
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetNewFlagsCount): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function
        ''' <summary>
        ''' Returns the user's flagged, active agenda rows dated today or later, ordered by the
        ''' built fecha text, each mapped through DataRow2Object. Unlike GetNewFlagsCount, this
        ''' filter looks only at the date and not the hour, and its join uses only CRONOID = CODIGO,
        ''' so the count and this list can differ. A Nothing or empty table gives an empty list,
        ''' never Nothing.
        ''' </summary>
        Public Function GetNewFlags(ByVal UserId As Integer) As List(Of EntityObjects.CLS_MessageInfo)
            Try
                Dim dt As DataTable
                dt = SqlHelper.ExecuteDatatable(String.Format("SELECT CS.*,(cs.anoinicio+'-'+cs.mesinicio+'-'+cs.diainicio) as fecha FROM CONSFND_CITASAGENDA CS INNER JOIN CONSFND_CRONOSGROUP CGS on CS.CRONOID= CGS.CODIGO where CS.USUARIOCITAID = {0} AND CS.ESTADOID = 1 AND CS.FLAGGED = 1 AND (((cs.anoinicio+'-'+cs.mesinicio+'-'+cs.diainicio)>='{1}')) ORDER BY fecha", _
                                                              UserId, Format(Date.Now, "yyyy-MM-dd")), ConnectionString)
                Dim result As New List(Of EntityObjects.CLS_MessageInfo)
                If dt IsNot Nothing Then

                    If dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            result.Add(DataRow2Object(row))
                        Next
                    End If
                End If
                Return result
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetNewFlags): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing when no row has this messageid; otherwise it maps the first row. The
        ''' column list names every column DataRow2Object reads, so the mapping finds each one.
        ''' </summary>
        Public Function GetMessage(ByVal Id As Integer) As EntityObjects.CLS_MessageInfo
            Dim result As EntityObjects.CLS_MessageInfo = Nothing
            Try
                Dim dt As DataTable
                dt = SqlHelper.ExecuteDatatable(String.Format("SELECT cn.messageid,cn.werecip_id,cn.sendercomp_id,cn.sender_id,cn.messagedate,cn.messagehour,cn.lastupdate,cn.needreadconfirmation,cn.text1,cn.text2,cn.text3,cn.finaldate,cn.initialdate,cn.asunto,cn.ubicacion,cn.status,cn.scheduleCode,cn.activityid,cn.htmlfield,cn.idconfirmationmessage,cn.initialhour,cn.IdMensajeElementos,cn.destinomails,cn.messagetypeid FROM consfnd_message cn where cn.messageid={0}", _
                                                                       Id), ConnectionString)
                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then
                        result = DataRow2Object(dt.Rows(0))
                    End If
                End If
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetMessage): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' The single row-to-object mapping used by every list and lookup method. Nullable columns
        ''' guarded by IsDBNull leave the property at its default. Columns read with ToString turn
        ''' DBNull into an empty string. The row must contain every column named here, or the
        ''' DataRow indexer throws and the error is rewrapped below.
        ''' </summary>
        Private Function DataRow2Object(ByVal drRow As DataRow) As EntityObjects.CLS_MessageInfo
            Try
                If drRow IsNot Nothing Then
                    Dim Obj As New EntityObjects.CLS_MessageInfo
                    With Obj
                        If Not IsDBNull(drRow("messagedate")) Then .CreationDate = drRow("messagedate")
                        .CreationHour = drRow("messagehour").ToString.Trim
                        If Not IsDBNull(drRow("werecip_id")) Then .DestinationId = drRow("werecip_id")
                        If Not IsDBNull(drRow("finaldate")) Then .FinalDate = drRow("finaldate")
                        If Not IsDBNull(drRow("initialdate")) Then .InitialDate = drRow("initialdate")
                        If Not IsDBNull(drRow("messageid")) Then .Id = drRow("messageid")
                        ' Rejoins the three text columns in order; DBNull parts format as empty
                        ' strings. This mirrors the 80-character split in GetInsertScript and
                        ' GetUpdateString: a 200-character message is stored as 80, 80 and 40
                        ' characters and read back whole.
                        .Message = String.Format("{0}{1}{2}", drRow("text1"), drRow("text2"), drRow("text3"))
                        ' A DBNull messagetypeid becomes an empty string, which makes
                        ' MapStringMessageType throw, so the whole row fails to map rather than
                        ' getting a default type.
                        .MessageType = MapStringMessageType(drRow("messagetypeid").ToString)
                        If Not IsDBNull(drRow("needreadconfirmation")) Then .NeedReadConfirmation = drRow("needreadconfirmation")
                        If Not IsDBNull(drRow("sender_id")) Then .SenderId = drRow("sender_id")
                        .SenderName = drRow("sendercomp_id").ToString
                        ' A status other than "0" or "1", or a null status, leaves Status at the
                        ' enum's zero value (see MapStringStatus).
                        .Status = MapStringStatus(drRow("status").ToString)
                        .Asunto = drRow("asunto").ToString()
                        .Ubicacion = drRow("ubicacion").ToString()
                        .ScheduleCode = drRow("scheduleCode").ToString()
                        If Not IsDBNull(drRow("htmlfield")) Then .HTMLField = drRow("htmlfield")
                        If Not IsDBNull(drRow("activityid")) Then .ActivityId = drRow("activityid")
                        If Not IsDBNull(drRow("idconfirmationmessage")) Then .IdConfirmationMessage = drRow("idconfirmationmessage")
                        If Not IsDBNull(drRow("destinomails")) Then .DestinoMails = drRow("destinomails")
                        If Not IsDBNull(drRow("initialhour")) Then .InitialHour = drRow("initialhour")
                    End With
                    Return Obj
                Else
                    ' This throw is caught by the Catch below and rewrapped with the GetMessage
                    ' label. The resulting text is "Error en CLS_Message(GetMessage):
                    ' DataRow2Object: DataRow No Puede Ser Nothing", and callers such as
                    ' GetNewFlags add their own prefix on top.
                    Throw New Exception("DataRow2Object: DataRow No Puede Ser Nothing")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetMessage): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try

        End Function
        ''' <summary>
        ''' Query by example. Each property is compared with a freshly constructed CLS_MessageInfo,
        ''' and an AND filter is added only where the value differs, so a property equal to its
        ''' default (for example Id 0) can never be searched for. It returns Nothing for a Nothing
        ''' argument and an empty list when no rows match. There is no Try here, so SqlHelper errors
        ''' reach the caller unwrapped.
        ''' </summary>
        Public Function FindBy(ByVal MessageInfo As EntityObjects.CLS_MessageInfo) As List(Of EntityObjects.CLS_MessageInfo)
            Dim Result As List(Of EntityObjects.CLS_MessageInfo) = Nothing
            If MessageInfo IsNot Nothing Then
                ' Starting with "Where 1=1" lets each filter begin with AND no matter which
                ' filters apply. With no filters at all, the query returns every row of the table.
                Dim wxFilters As String = "Where 1=1 "
                With MessageInfo
                    Dim defaultObject As New EntityObjects.CLS_MessageInfo
                    If .ActivityId <> defaultObject.ActivityId Then
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""={1} ", "activityid", .ActivityId)
                    End If
                    ' The change test ignores case, so a value that differs from the default only
                    ' in case adds no filter. Whether the SQL equality itself ignores case depends
                    ' on the database collation. Text values pass through sqlEscape before they
                    ' are embedded.
                    If String.Compare(.Asunto, defaultObject.Asunto, True) <> 0 Then
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""='{1}' ", "asunto", sqlEscape(.Asunto))
                    End If
                    If .DestinationId <> defaultObject.DestinationId Then
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""={1} ", "werecip_id", .DestinationId)
                    End If
                    If .Id <> defaultObject.Id Then
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""={1} ", "messageid", .Id)
                    End If
                    ' The whole Message is compared only with text1, so a match requires the
                    ' message to fit in text1, which holds up to 80 characters when written by
                    ' this class.
                    If String.Compare(.Message, defaultObject.Message, True) <> 0 Then
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""='{1}' ", "text1", sqlEscape(.Message))
                    End If
                    If .MessageType <> defaultObject.MessageType Then
                        ' The MapStatusMessage2Int overload that takes eMessageType is chosen here
                        ' by the argument's enum type, and it produces "0" for Personal and "1"
                        ' for Notification.
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""={1} ", "messagetypeid", MapStatusMessage2Int(.MessageType))
                    End If
                    If .SenderId <> defaultObject.SenderId Then
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""={1} ", "sender_id", .SenderId)
                    End If

                    If .Status <> defaultObject.Status Then
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""={1} ", "status", MapStatusMessage2Int(.Status))
                    End If
                    If String.Compare(.ScheduleCode, defaultObject.ScheduleCode, True) <> 0 Then
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""='{1}' ", "scheduleCode", sqlEscape(.ScheduleCode))
                    End If
                    If String.Compare(.HTMLField, defaultObject.HTMLField, True) <> 0 Then
                        wxFilters &= String.Format(" AND ""Consfnd_message"".""{0}""='{1}' ", "htmlfield", sqlEscape(.HTMLField))
                    End If
                End With
                ' The double-quoted identifiers in the filters are read as column names by SQL
                ' Server when QUOTED_IDENTIFIER is on. Every row is mapped through DataRow2Object,
                ' so the table must expose every column it reads.
                Dim Query As String = String.Format("SELECT * FROM {0} {1}", "Consfnd_message", wxFilters)
                Dim DataTable As DataTable = SqlHelper.ExecuteDatatable(Query, ConnectionString)
                Result = New List(Of EntityObjects.CLS_MessageInfo)
                If DataTable IsNot Nothing Then
                    If DataTable.Rows.Count > 0 Then
                        For Each Row As DataRow In DataTable.Rows
                            Result.Add(DataRow2Object(Row))
                        Next
                    End If
                End If
            End If
            Return Result

        End Function
        ''' <summary>
        ''' Inbox view as a raw DataTable: the recipient's messages with status 0 or 1. Ordering by
        ''' status puts unread (0) first, and within each group the highest messageid comes first.
        ''' Three integer columns are added: Readed from status, Mensaje from needreadconfirmation,
        ''' and Flag, which is always 0.
        ''' </summary>
        Public Function GetAllMessageByUser(ByVal UserId As Integer) As DataTable
            Dim Result As DataTable = Nothing
            Try
                Dim dt As DataTable
                dt = SqlHelper.ExecuteDatatable(String.Format("SELECT cn.messageid,cn.werecip_id,cn.sendercomp_id,cn.sender_id,cn.messagedate,cn.lastupdate,cn.needreadconfirmation,cn.text1,cn.text2,cn.text3,cn.finaldate,cn.initialdate,cn.asunto,cn.ubicacion,cn.status,cn.scheduleCode,cn.activityid FROM consfnd_message cn where cn.werecip_id={0} and (cn.status=1 or cn.status=0) order by cn.status, cn.messageid desc ", UserId), ConnectionString)

                Dim colReaded As New DataColumn("Readed", GetType(Integer))
                Dim colFlag As New DataColumn("Flag", GetType(Integer))
                Dim colMensaje As New DataColumn("Mensaje", GetType(Integer))
                ' Flag gets a DefaultValue so the rows already in the table are filled with 0 when
                ' the column is added. Readed and Mensaje have no default and are set row by row
                ' in the loop below.
                colFlag.DefaultValue = 0
                dt.Columns.Add(colReaded)
                dt.Columns.Add(colFlag)
                dt.Columns.Add(colMensaje)
                For Each vRow As DataRow In dt.Rows
                    ' Late-bound comparison of the column value with "1": status 1 gives Readed 1,
                    ' and anything else gives 0. Mensaje follows the same rule for
                    ' needreadconfirmation.
                    If vRow("status") = "1" Then
                        vRow("Readed") = 1
                    Else
                        vRow("Readed") = 0
                    End If
                    If vRow("needreadconfirmation") = "1" Then
                        vRow("Mensaje") = 1
                    Else
                        vRow("Mensaje") = 0
                    End If
                Next
                Result = dt
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetAllMessageByUser): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Sent-items view: every message from SenderId regardless of status, newest messageid
        ''' first. The extra Readed column is untyped, defaults to 0 and is added only when rows
        ''' exist, so an empty result has no Readed column and consumers must allow for that.
        ''' </summary>
        Public Function GetAllSendedMessageByUser(ByVal SenderId As Integer) As DataTable
            Dim Result As DataTable = Nothing
            Try
                Dim dt As DataTable
                dt = SqlHelper.ExecuteDatatable(String.Format("SELECT cn.messageid,cn.werecip_Id,cn.sendercomp_id,cn.sender_id,cn.messagedate,cn.lastupdate,cn.needreadconfirmation,cn.text1,cn.text2,cn.text3,cn.finaldate,cn.initialdate,cn.asunto,cn.ubicacion,cn.status,cn.scheduleCode,cn.activityid FROM consfnd_message cn where cn.sender_id={0} Order by cn.messageid desc", SenderId), ConnectionString)

                If dt IsNot Nothing Then
                    If dt.Rows.Count <> 0 Then
                        Dim colFlag As New DataColumn("Readed")
                        colFlag.DefaultValue = 0
                        dt.Columns.Add(colFlag)
                    End If
                End If
                Result = dt
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetAllSendedMessageByUser): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Result
        End Function
        ''' <summary>
        ''' All of the user's flagged, active agenda rows with no date cutoff, ordered by the fecha
        ''' text built from the year, month and day parts. The raw table is returned unchanged.
        ''' </summary>
        Public Function GetAllFlagsByUser(ByVal UserId As Integer) As DataTable
            Dim result As DataTable = Nothing
            Try
                Dim dt As DataTable
                dt = SqlHelper.ExecuteDatatable(String.Format("SELECT CS.*,(cs.anoinicio+'-'+cs.mesinicio+'-'+cs.diainicio) as fecha FROM CONSFND_CITASAGENDA CS INNER JOIN CONSFND_CRONOSGROUP CGS on CS.CRONOID= CGS.CODIGO where CS.USUARIOCITAID = {0} AND CS.ESTADOID = 1 AND CS.FLAGGED = 1 ORDER BY fecha", _
                                                              UserId), ConnectionString)

                result = dt
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetAllFlagsByUser): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Maps the rows from GetAllFlagsByUser to objects. It has no Try block, so errors arrive
        ''' already wrapped by GetAllFlagsByUser or DataRow2Object, and a Nothing or empty table
        ''' gives an empty list.
        ''' </summary>
        Public Function GetFlagsByUser(ByVal UserId As Integer) As List(Of EntityObjects.CLS_MessageInfo)
            Dim _GetAllFlagsByUser As DataTable = GetAllFlagsByUser(UserId)
            Dim _result As New List(Of EntityObjects.CLS_MessageInfo)
            If _GetAllFlagsByUser IsNot Nothing Then
                If _GetAllFlagsByUser.Rows.Count > 0 Then
                    For Each Row As DataRow In _GetAllFlagsByUser.Rows
                        _result.Add(DataRow2Object(Row))
                    Next
                End If
            End If
            Return _result
        End Function

        ''' <summary>
        ''' Builds the INSERT text without running it; Insert executes it. The 29 listed columns
        ''' match the VALUES entries by position: STATUS is always 0, MESSAGEDATE and LASTUPDATE use
        ''' the server's GETDATE(), and IDMENSAJEELEMENTOS is NULL. Adding a column means editing
        ''' both lists and renumbering the placeholders. A Nothing argument returns an empty string.
        ''' </summary>
        Public Function GetInsertScript(ByVal MessageInfo As EntityObjects.CLS_MessageInfo) As String
            Dim Result As String = String.Empty
            Try
                If MessageInfo IsNot Nothing Then
                    With MessageInfo
                        Dim StrScript As New StringBuilder("INSERT INTO Consfnd_message (""MESSAGETYPEID"",""WERECIP_ID"",""SENDERCOMP_ID"",""MESSAGEDATE"",""MESSAGEHOUR"",""SENDER_ID"",""NEEDREADCONFIRMATION"",""TEXT1"",""TEXT2"",""TEXT3"",""INITIALDATE"",""FINALDATE"",""ASUNTO"",""UBICACION"",""SCHEDULECODE"",""ACTIVITYID"",""HTMLFIELD"",""IDCONFIRMATIONMESSAGE"",""DESTINOMAILS"",""AYUDA1ID"",""AYUDA2ID"",""AYUDA3ID"",""AYUDA1"",""AYUDA2"",""AYUDA3"",""STATUS"",""LASTUPDATE"",""CREATIONHOUR"",""IDMENSAJEELEMENTOS"") ")
                        StrScript.AppendLine()
                        ' Mid splits Message into characters 1-80, 81-160 and 161-240, and
                        ' anything beyond 240 is not stored (a 250-character message loses its
                        ' last 10). MESSAGEHOUR comes from Now.ToShortTimeString, so its format
                        ' follows the current culture. Dates later than 1950-01-01 become
                        ' convert(date,'yyyy-MM-dd'); any earlier or unset Date is written as
                        ' NULL.
                        StrScript.AppendLine(String.Format("VALUES ({0},{1},'{2}',GETDATE(),'{3}',{4},{5},'{6}','{7}','{8}',{9},{10},'{11}','{12}','{13}',{14},'{15}',{16},'{17}',{18},{19},{20},'{21}','{22}','{23}',0,GETDATE(),'{24}',NULL)", _
                                                            MapStatusMessage2Int(.MessageType), _
                                                            .DestinationId, _
                                                            sqlEscape(.SenderName), _
                                                            Now.ToShortTimeString, _
                                                              .SenderId, _
                                                             IIf(.NeedReadConfirmation, 1, 0), _
                                                             sqlEscape(Mid(.Message, 1, 80)), _
                                                             sqlEscape(Mid(.Message, 81, 80)), _
                                                             sqlEscape(Mid(.Message, 161, 80)), _
                                                             IIf(.InitialDate > New Date(1950, 1, 1), String.Format("convert(date,'{0}')", Format(.InitialDate, "yyyy-MM-dd")), "null"), _
                                                             IIf(.FinalDate > New Date(1950, 1, 1), String.Format("convert(date,'{0}')", Format(.FinalDate, "yyyy-MM-dd")), "null"), _
                                                              sqlEscape(.Asunto), _
                                                             sqlEscape(.Ubicacion), _
                                                             sqlEscape(.ScheduleCode), _
                                                             .ActivityId, _
                                                           sqlEscape(.HTMLField), _
                                                           .IdConfirmationMessage, _
                                                            sqlEscape(.DestinoMails), _
                                                            .IdHelp1, _
                                                            .IdHelp2, _
                                                            .IdHelp3, _
                                                            sqlEscape(.Ayuda1), _
                                                            sqlEscape(.Ayuda2), _
                                                            sqlEscape(.Ayuda3), _
                                                            sqlEscape(.CreationHour)))
                        Result = StrScript.ToString
                    End With
                End If
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetInsertScript): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Appending SELECT SCOPE_IDENTITY() in the same batch makes the scalar the identity value
        ''' of the row just inserted, which is converted to Integer and returned as the new message
        ''' id.
        ''' </summary>
        Public Function Insert(ByVal MessageInfo As EntityObjects.CLS_MessageInfo) As Integer
            Try
                Dim Result As Integer = SqlHelper.ExecuteScalar(GetInsertScript(MessageInfo) & "; SELECT SCOPE_IDENTITY()", ConnectionString)
                Return Result
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(Insert): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function
        ''' <summary>
        ''' Builds an UPDATE that always rewrites the same 13 columns from the object, keyed by Id.
        ''' There are no partial updates, so callers should load the message first to avoid
        ''' overwriting fields with defaults. Recipient, sender, type and creation columns are never
        ''' changed. A Nothing argument returns Nothing.
        ''' </summary>
        Public Function GetUpdateString(ByVal MessageInfo As EntityObjects.CLS_MessageInfo) As String
            Dim Result As String = Nothing
            Try
                If MessageInfo IsNot Nothing Then
                    With MessageInfo
                        Dim StrScript As New StringBuilder("UPDATE Consfnd_message SET ")
                        StrScript.AppendLine()
                        ' Numeric columns such as status and activityid are written as quoted
                        ' strings, and SQL Server converts them implicitly to the column type.
                        ' Each SET line but the last ends in a comma, so a new column must keep
                        ' that pattern before the WHERE line.
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "status", MapStatusMessage2Int(.Status)))
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "text1", sqlEscape(Mid(.Message, 1, 80))))
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "text2", sqlEscape(Mid(.Message, 81, 80))))
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "text3", sqlEscape(Mid(.Message, 161, 80))))
                        ' The same 1950 threshold as the insert applies: an unset InitialDate or
                        ' FinalDate clears the stored date to NULL.
                        StrScript.AppendLine(String.Format("""{0}""={1},", "initialdate", IIf(.InitialDate > New Date(1950, 1, 1), String.Format("convert(date,'{0}')", Format(.InitialDate, "yyyy-MM-dd")), "null")))
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "asunto", sqlEscape(.Asunto)))
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "ubicacion", sqlEscape(.Ubicacion)))
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "scheduleCode", sqlEscape(.ScheduleCode)))
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "activityid", sqlEscape(.ActivityId)))
                        StrScript.AppendLine(String.Format("""{0}""={1},", "finaldate", IIf(.FinalDate > New Date(1950, 1, 1), String.Format("convert(date,'{0}')", Format(.FinalDate, "yyyy-MM-dd")), "null")))
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "htmlfield", sqlEscape(.HTMLField)))
                        StrScript.AppendLine(String.Format("""{0}""='{1}',", "needreadconfirmation", sqlEscape(.NeedReadConfirmation)))
                        StrScript.AppendLine(String.Format("""{0}""='{1}'", "idconfirmationmessage", sqlEscape(.IdConfirmationMessage)))
                        StrScript.AppendLine(String.Format("WHERE ""messageid""={0} ", .Id))
                        Result = StrScript.ToString
                    End With
                End If
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(GetUpdateString): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Result
        End Function
        Public Function Update(ByVal MessageInfo As EntityObjects.CLS_MessageInfo) As Integer
            Try
                Dim Result As Integer = SqlHelper.ExecuteScalar(GetUpdateString(MessageInfo) & "; SELECT @@ROWCOUNT", ConnectionString)
                Return Result
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(Update): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Returns the number of deleted rows: 1 when the id exists and 0 when it does not.
        ''' </summary>
        Public Function Delete(ByVal MessageId As Integer) As Integer
            Try
                Dim Result As Integer = SqlHelper.ExecuteScalar(String.Format("Delete  From Consfnd_message Where messageid={0}; SELECT @@ROWCOUNT", MessageId), ConnectionString)
                Return Result
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(Delete): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function


        ''' <summary>
        ''' Converts a status to the text stored in the status column: Unread gives "0" and Readed
        ''' gives "1". Any other value returns an empty string. The overload below shares the name
        ''' and is chosen by the argument's enum type.
        ''' </summary>
        Private Function MapStatusMessage2Int(ByVal MessageStatus As EntityObjects.CLS_MessageInfo.eStatus) As String
            Dim Result As String = String.Empty
            Try
                Select Case MessageStatus
                    Case EntityObjects.CLS_MessageInfo.eStatus.Unread
                        Result = "0"
                        Exit Select
                    Case EntityObjects.CLS_MessageInfo.eStatus.Readed
                        Result = "1"
                        Exit Select
                End Select
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(MapStatusMessage2Int): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Converts a message type to the text stored in messagetypeid: Personal gives "0" and
        ''' Notification gives "1". Any other value returns an empty string.
        ''' </summary>
        Private Function MapStatusMessage2Int(ByVal MessageType As EntityObjects.CLS_MessageInfo.eMessageType) As String
            Dim Result As String = String.Empty
            Try
                Select Case MessageType
                    Case EntityObjects.CLS_MessageInfo.eMessageType.Personal
                        Result = "0"
                        Exit Select
                    Case EntityObjects.CLS_MessageInfo.eMessageType.Notification
                        Result = "1"
                        Exit Select
                End Select
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(MapStatusMessage2Int): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Inverse of the type mapping. "0" gives Personal and "1" gives Notification, while any
        ''' other non-empty text leaves the enum's zero value. An empty or Nothing string throws;
        ''' that throw is caught just below and rethrown as "Error en
        ''' CLS_Message(MapStringMessageType): Argumento no puede ser nulo".
        ''' </summary>
        Private Function MapStringMessageType(ByVal StringMessageType As String) As EntityObjects.CLS_MessageInfo.eMessageType
            Dim Result As EntityObjects.CLS_MessageInfo.eMessageType
            Try
                If Not String.IsNullOrEmpty(StringMessageType) Then
                    Select Case StringMessageType
                        Case "0"
                            Result = EntityObjects.CLS_MessageInfo.eMessageType.Personal
                            Exit Select
                        Case "1"
                            Result = EntityObjects.CLS_MessageInfo.eMessageType.Notification
                            Exit Select
                    End Select
                Else
                    Throw New Exception("Argumento no puede ser nulo")
                End If
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(MapStringMessageType): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Inverse of the status mapping: "1" gives Readed and "0" gives Unread. Unlike
        ''' MapStringMessageType, an empty or Nothing string does not throw and returns the enum's
        ''' zero value.
        ''' </summary>
        Private Function MapStringStatus(ByVal StringStatus As String) As EntityObjects.CLS_MessageInfo.eStatus
            Dim Result As EntityObjects.CLS_MessageInfo.eStatus
            Try
                If Not String.IsNullOrEmpty(StringStatus) Then
                    Select Case StringStatus
                        Case "1"
                            Result = EntityObjects.CLS_MessageInfo.eStatus.Readed
                            Exit Select
                        Case "0"
                            Result = EntityObjects.CLS_MessageInfo.eStatus.Unread
                            Exit Select
                    End Select
                End If
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(MapStringStatus): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
            Return Result
        End Function


        ''' <summary>
        ''' Sets status back to 0, the Unread value used by MapStatusMessage2Int, for the single
        ''' message with this id.
        ''' </summary>
        Public Function SetNotReaded(ByVal Id As Integer) As Integer
            Try
                Dim Result As Integer = SqlHelper.ExecuteScalar(String.Format("UPDATE Consfnd_message SET {0}=0 WHERE ""messageid""={1}", _
                                                                   "status", Id), ConnectionString)
                Return Result
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(SetNotReaded): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

        ''' <summary>
        ''' Deletes every row, with no filter. The table name is schema-qualified as fnd here, while
        ''' the other methods use the bare name and rely on the connection's default schema.
        ''' </summary>
        Public Sub DeleteAllMessage()
            Try
                SqlHelper.ExecuteScalar(String.Format("Delete From fnd.Consfnd_message "), ConnectionString)
            Catch ex As Exception
                Dim message As String = String.Format("Error en CLS_Message(Update): {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try

        End Sub
        Public Function DeleteSendedMail(ByVal Id As Integer) As Integer
            Try
                Dim Result As Integer = SqlHelper.ExecuteScalar(String.Format("Delete From Consfnd_message Where MessageId={0}; SELECT @@ROWCOUNT", _
                                                                   Id), ConnectionString)
                Return Result
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function
    End Class
End Namespace
