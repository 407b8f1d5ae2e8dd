Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' The calendar display settings (book iScheduleUserConfig), as InternalBooks.CLS_ScheduleUserBookConfigurationDAL reads and writes them.
    ''' </summary>
    Public Class CLS_ScheduleUserConfigurationInfo
        ''' <summary>
        ''' InitialHour and FinalHour are strings and start empty, so they must be parsed before any
        ''' comparison.
        ''' </summary>
        Public Property InitialHour As String = String.Empty
        Public Property FinalHour As String = String.Empty
        ''' <summary>
        ''' Interval and AnticipationDays start at 0 and have no range check here.
        ''' </summary>
        Public Property Interval As Integer
        Public Property AnticipationDays As Integer
        Public Property ViewExpiredActivities As Boolean
        ''' <summary>
        ''' Background, Duration and Text colors each come in the same five variants (plain,
        ''' Cancelled, Finished, InProcess, Finalizado), fifteen properties in all. Each starts as
        ''' the default System.Drawing.Color, which equals Color.Empty, so an unset color has
        ''' IsEmpty True and differs from every named color.
        ''' </summary>
        Public Property BackgroundColor As System.Drawing.Color
        Public Property BackgroundCancelledColor As System.Drawing.Color
        Public Property BackgroundFinishedColor As System.Drawing.Color
        Public Property BackgroundInProcessColor As System.Drawing.Color
        Public Property BackgroundFinalizadoColor As System.Drawing.Color
        Public Property DurationColor As System.Drawing.Color
        Public Property DurationCancelledColor As System.Drawing.Color
        Public Property DurationFinishedColor As System.Drawing.Color
        Public Property DurationInProcessColor As System.Drawing.Color
        Public Property DurationFinalizadoColor As System.Drawing.Color
        Public Property TextColor As System.Drawing.Color
        Public Property TextCancelledColor As System.Drawing.Color
        Public Property TextFinishedColor As System.Drawing.Color
        Public Property TextInProcessColor As System.Drawing.Color
        Public Property TextFinalizadoColor As System.Drawing.Color
        ''' <summary>
        ''' GroupType and ActiveViewType are plain Integers that start at 0.
        ''' </summary>
        Public Property GroupType As Integer
        Public Property ActiveViewType As Integer
    End Class
End Namespace
