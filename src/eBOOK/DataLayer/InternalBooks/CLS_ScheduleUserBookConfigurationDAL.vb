' Loads, creates and updates the schedule display settings for the book named by BookName.
' GetEntityObject asks CLS_MAESTRA for the header table behind that book, selects everything from
' it and maps the first row into a CLS_ScheduleUserConfigurationInfo. Stored integers are turned
' back into Color values with Color.FromArgb. Insert and Update do the reverse: each builds the
' same list of CLS_FieldValues, with colors stored as ToArgb integers, and passes it to
' Functions.InsertinBook or Functions.UpdateinBook. The signed ARGB integer is the shared format,
' so a color written by either method reads back unchanged as long as the stored value still
' parses with CInt.
Imports System.Drawing
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Namespace eBook.DataLayer.InternalBooks
Public Class CLS_ScheduleUserBookConfigurationDAL
    ''' <summary>
    ''' The same key is used to look up the header table for reads and is passed to the insert and
    ''' update helpers, so reads and writes address the same book.
    ''' </summary>
    Public Const BookName As String = "iScheduleUserConfig"

    ''' <summary>
    ''' Returns Nothing when no table or no rows come back, and also when any mapping step throws.
    ''' In that case the user sees a message box instead of an exception, so callers cannot tell "no
    ''' configuration yet" from "read failed".
    ''' </summary>
    Public Function GetEntityObject() As CLS_ScheduleUserConfigurationInfo
        Dim drHeader As DataRow
        Dim entityObj As CLS_ScheduleUserConfigurationInfo
        Dim dt As DataTable
        Dim strQuery As String
        Try
            Dim dataTool As New CLS_MAESTRA
            Dim cabecera As String = dataTool.GetHeaderTableName(BookName)
            strQuery = cabecera
            ' The query has no filter or ordering, so which rows come back depends entirely on the
            ' table's contents.
            dt = SqlHelper.ExecuteDatatable("SELECT * FROM " & strQuery, CONFIG.CONN_STRING_BOOK)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' Only the first row is mapped and any extra rows are ignored. Without an
                    ' ORDER BY, the query does not fix which row counts as first.
                    drHeader = dt.Rows(0)
                    Dim scheduleConfigInfo As New CLS_ScheduleUserConfigurationInfo
                    entityObj = scheduleConfigInfo

                    ' The two hour columns have no DBNull guard; DBNull.Value.ToString() yields an
                    ' empty string, so a null hour becomes "" rather than an error.
                    entityObj.InitialHour = drHeader("INITHOUR").ToString().Trim()
                    entityObj.FinalHour = drHeader("FINALHOUR").ToString().Trim()
                    ' Every later column is guarded by IsDBNull, so a null leaves that property at
                    ' whatever value a new CLS_ScheduleUserConfigurationInfo starts with.
                    If Not IsDBNull(drHeader("INTERVAL")) Then
                        entityObj.Interval = CInt(drHeader("INTERVAL"))
                    End If


                    If Not IsDBNull(drHeader("ANTICIPATIONDAYS")) Then entityObj.AnticipationDays = CInt(drHeader("ANTICIPATIONDAYS"))
                    If Not IsDBNull(drHeader("VIEWEXPIREDACTIVITIES")) Then entityObj.ViewExpiredActivities = CBool(drHeader("VIEWEXPIREDACTIVITIES"))
                    ' Colors are trimmed text parsed by CInt and fed to FromArgb. For example,
                    ' -16777216 is 0xFF000000, which is opaque black. Text that does not parse, or
                    ' that falls outside Int32, throws and sends the whole read to the Catch, so
                    ' one bad color loses the entire configuration.
                    If Not IsDBNull(drHeader("BACKGROUND_CANCELLED_COLOR")) Then entityObj.BackgroundCancelledColor = Color.FromArgb(CInt(drHeader("BACKGROUND_CANCELLED_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("BACKGROUND_COLOR")) Then entityObj.BackgroundColor = Color.FromArgb(CInt(drHeader("BACKGROUND_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("BACKGROUND_FINISHED_COLOR")) Then entityObj.BackgroundFinishedColor = Color.FromArgb(CInt(drHeader("BACKGROUND_FINISHED_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("BACKGROUND_INPROCESS_COLOR")) Then entityObj.BackgroundInProcessColor = Color.FromArgb(CInt(drHeader("BACKGROUND_INPROCESS_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("DURATION_CANCELLED_COLOR")) Then entityObj.DurationCancelledColor = Color.FromArgb(CInt(drHeader("DURATION_CANCELLED_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("DURATION_COLOR")) Then entityObj.DurationColor = Color.FromArgb(CInt(drHeader("DURATION_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("DURATION_FINISHED_COLOR")) Then entityObj.DurationFinishedColor = Color.FromArgb(CInt(drHeader("DURATION_FINISHED_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("DURATION_INPROCESS_COLOR")) Then entityObj.DurationInProcessColor = Color.FromArgb(CInt(drHeader("DURATION_INPROCESS_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("TEXT_CANCELLED_COLOR")) Then entityObj.TextCancelledColor = Color.FromArgb(CInt(drHeader("TEXT_CANCELLED_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("TEXT_COLOR")) Then entityObj.TextColor = Color.FromArgb(CInt(drHeader("TEXT_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("TEXT_FINISHED_COLOR")) Then entityObj.TextFinishedColor = Color.FromArgb(CInt(drHeader("TEXT_FINISHED_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("TEXT_INPROCESS_COLOR")) Then entityObj.TextInProcessColor = Color.FromArgb(CInt(drHeader("TEXT_INPROCESS_COLOR").ToString().Trim()))

                    ' The FINALIZADO trio is a separate set of columns from the FINISHED trio;
                    ' both are read and written independently.
                    If Not IsDBNull(drHeader("BACKGROUND_FINALIZADO_COLOR")) Then entityObj.BackgroundFinalizadoColor = Color.FromArgb(CInt(drHeader("BACKGROUND_FINALIZADO_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("DURATION_FINALIZADO_COLOR")) Then entityObj.DurationFinalizadoColor = Color.FromArgb(CInt(drHeader("DURATION_FINALIZADO_COLOR").ToString().Trim()))
                    If Not IsDBNull(drHeader("TEXT_FINALIZADO_COLOR")) Then entityObj.TextFinalizadoColor = Color.FromArgb(CInt(drHeader("TEXT_FINALIZADO_COLOR").ToString().Trim()))



                    ' CInt rounds rather than truncates, so a fractional stored value would be
                    ' rounded to the nearest integer.
                    If Not IsDBNull(drHeader("GROUP_TYPE")) Then entityObj.GroupType = CInt(drHeader("GROUP_TYPE"))
                    If Not IsDBNull(drHeader("ACTIVE_VIEW_TYPE")) Then entityObj.ActiveViewType = CInt(drHeader("ACTIVE_VIEW_TYPE"))
                    ' entityObj is only a second reference to scheduleConfigInfo, so clearing it
                    ' does not affect the object returned on the next line.
                    entityObj = Nothing
                    Return scheduleConfigInfo
                End If


            End If
        Catch ex As Exception
            ' After the message the method falls through to Return Nothing; the exception is not
            ' rethrown.
            MessageBox.Show("Error al Mapear los Datos Para CLS_ScheduleUserBookConfigurationDAL." & ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends 22 column values: five scalar settings, fifteen colors (default, in-process, finished,
    ''' cancelled and finalizado, each with duration, text and background), and the two view
    ''' numbers. The result of InsertinBook is returned as-is. A Nothing argument fails at the first
    ''' property read and ends in the Catch below.
    ''' </summary>
    Public Function Insert(ScheduleConfigInfo As CLS_ScheduleUserConfigurationInfo) As Integer
        Dim lista As List(Of CLS_FieldValues)
        Dim oCurrentInfo As CLS_ScheduleUserConfigurationInfo
        Dim currentCOLOR As Color
        Try
            lista = New List(Of CLS_FieldValues)

            oCurrentInfo = ScheduleConfigInfo


            lista.Add(New CLS_FieldValues("INITHOUR", oCurrentInfo.InitialHour, FieldType.Texto))
            lista.Add(New CLS_FieldValues("FINALHOUR", oCurrentInfo.FinalHour, FieldType.Texto))
            ' Interval, AnticipationDays and ViewExpiredActivities are sent as Texto even though
            ' GetEntityObject reads them back with CInt and CBool. Reading them back therefore
            ' depends on the stored text converting cleanly.
            lista.Add(New CLS_FieldValues("INTERVAL", oCurrentInfo.Interval, FieldType.Texto))
            lista.Add(New CLS_FieldValues("ANTICIPATIONDAYS", oCurrentInfo.AnticipationDays, FieldType.Texto))
            lista.Add(New CLS_FieldValues("VIEWEXPIREDACTIVITIES", oCurrentInfo.ViewExpiredActivities, FieldType.Texto))
            ' currentCOLOR is reused for each color in turn. ToArgb packs alpha into the high
            ' byte; for example, Color.Red becomes -65536 (0xFFFF0000). An unset Color.Empty gives
            ' 0, which FromArgb later reads as transparent black rather than empty.
            currentCOLOR = oCurrentInfo.DurationColor
            lista.Add(New CLS_FieldValues("DURATION_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.TextColor
            lista.Add(New CLS_FieldValues("TEXT_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.BackgroundColor
            lista.Add(New CLS_FieldValues("BACKGROUND_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.DurationInProcessColor
            lista.Add(New CLS_FieldValues("DURATION_INPROCESS_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.TextInProcessColor
            lista.Add(New CLS_FieldValues("TEXT_INPROCESS_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.BackgroundInProcessColor
            lista.Add(New CLS_FieldValues("BACKGROUND_INPROCESS_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.DurationFinishedColor
            lista.Add(New CLS_FieldValues("DURATION_FINISHED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.TextFinishedColor
            lista.Add(New CLS_FieldValues("TEXT_FINISHED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.BackgroundFinishedColor
            lista.Add(New CLS_FieldValues("BACKGROUND_FINISHED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.DurationCancelledColor
            lista.Add(New CLS_FieldValues("DURATION_CANCELLED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.TextCancelledColor
            lista.Add(New CLS_FieldValues("TEXT_CANCELLED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.BackgroundCancelledColor
            lista.Add(New CLS_FieldValues("BACKGROUND_CANCELLED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.DurationFinalizadoColor
            lista.Add(New CLS_FieldValues("DURATION_FINALIZADO_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.TextFinalizadoColor
            lista.Add(New CLS_FieldValues("TEXT_FINALIZADO_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
            currentCOLOR = oCurrentInfo.BackgroundFinalizadoColor
            lista.Add(New CLS_FieldValues("BACKGROUND_FINALIZADO_COLOR", currentCOLOR.ToArgb, FieldType.Texto))

            ' These two values are the only ones marked Numero; every other field in the list is
            ' sent as Texto.
            lista.Add(New CLS_FieldValues("GROUP_TYPE", oCurrentInfo.GroupType, FieldType.Numero))
            lista.Add(New CLS_FieldValues("ACTIVE_VIEW_TYPE", oCurrentInfo.ActiveViewType, FieldType.Numero))
            ' The empty third argument leaves that parameter of InsertinBook at its default.
            Return Functions.InsertinBook(BookName, lista,, CONFIG.CONN_STRING_BOOK)
        Catch ex As Exception

            ' The error is written to the console and then rethrown, so unlike GetEntityObject the
            ' caller sees the failure.
            Console.WriteLine(String.Format("Error al Adicionar el Registro en el Libro Cabecera - Libro :{0}", ex.Message))
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds the same 22 values as Insert, with no Try block, so any exception reaches the caller
    ''' directly. A column added to or removed from the table must be changed here, in Insert and in
    ''' GetEntityObject together, or the round trip breaks.
    ''' </summary>
    Public Function Update(ScheduleConfigInfo As CLS_ScheduleUserConfigurationInfo) As Integer
        Dim lista As List(Of CLS_FieldValues)
        Dim oCurrentInfo As CLS_ScheduleUserConfigurationInfo
        Dim currentCOLOR As Color
        lista = New List(Of CLS_FieldValues)

        oCurrentInfo = ScheduleConfigInfo

        lista.Add(New CLS_FieldValues("INITHOUR", oCurrentInfo.InitialHour, FieldType.Texto))
        lista.Add(New CLS_FieldValues("FINALHOUR", oCurrentInfo.FinalHour, FieldType.Texto))
        lista.Add(New CLS_FieldValues("INTERVAL", oCurrentInfo.Interval, FieldType.Texto))
        lista.Add(New CLS_FieldValues("ANTICIPATIONDAYS", oCurrentInfo.AnticipationDays, FieldType.Texto))
        lista.Add(New CLS_FieldValues("VIEWEXPIREDACTIVITIES", oCurrentInfo.ViewExpiredActivities, FieldType.Texto))

        ' Colors use the same ToArgb encoding as Insert, which is what lets GetEntityObject
        ' rebuild them with FromArgb.
        currentCOLOR = oCurrentInfo.DurationColor
        lista.Add(New CLS_FieldValues("DURATION_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.TextColor
        lista.Add(New CLS_FieldValues("TEXT_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.BackgroundColor
        lista.Add(New CLS_FieldValues("BACKGROUND_COLOR", currentCOLOR.ToArgb, FieldType.Texto))

        currentCOLOR = oCurrentInfo.DurationInProcessColor
        lista.Add(New CLS_FieldValues("DURATION_INPROCESS_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.TextInProcessColor
        lista.Add(New CLS_FieldValues("TEXT_INPROCESS_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.BackgroundInProcessColor
        lista.Add(New CLS_FieldValues("BACKGROUND_INPROCESS_COLOR", currentCOLOR.ToArgb, FieldType.Texto))

        currentCOLOR = oCurrentInfo.DurationFinishedColor
        lista.Add(New CLS_FieldValues("DURATION_FINISHED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.TextFinishedColor
        lista.Add(New CLS_FieldValues("TEXT_FINISHED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.BackgroundFinishedColor
        lista.Add(New CLS_FieldValues("BACKGROUND_FINISHED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))

        currentCOLOR = oCurrentInfo.DurationCancelledColor
        lista.Add(New CLS_FieldValues("DURATION_CANCELLED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.TextCancelledColor
        lista.Add(New CLS_FieldValues("TEXT_CANCELLED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.BackgroundCancelledColor
        lista.Add(New CLS_FieldValues("BACKGROUND_CANCELLED_COLOR", currentCOLOR.ToArgb, FieldType.Texto))

        currentCOLOR = oCurrentInfo.DurationFinalizadoColor
        lista.Add(New CLS_FieldValues("DURATION_FINALIZADO_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.TextFinalizadoColor
        lista.Add(New CLS_FieldValues("TEXT_FINALIZADO_COLOR", currentCOLOR.ToArgb, FieldType.Texto))
        currentCOLOR = oCurrentInfo.BackgroundFinalizadoColor
        lista.Add(New CLS_FieldValues("BACKGROUND_FINALIZADO_COLOR", currentCOLOR.ToArgb, FieldType.Texto))

        ' GROUP_TYPE and ACTIVE_VIEW_TYPE keep the Numero type used by Insert, so both methods
        ' describe the columns identically.
        lista.Add(New CLS_FieldValues("GROUP_TYPE", oCurrentInfo.GroupType, FieldType.Numero))
        lista.Add(New CLS_FieldValues("ACTIVE_VIEW_TYPE", oCurrentInfo.ActiveViewType, FieldType.Numero))
        ' The integer from UpdateinBook is returned unchanged. The empty third argument is left at
        ' its default, and the fourth is fixed at 1 on every call.
        Dim iRes As Integer = Functions.UpdateinBook(BookName, lista, , 1, CONFIG.CONN_STRING_BOOK)

        Return iRes
    End Function

End Class
End Namespace
