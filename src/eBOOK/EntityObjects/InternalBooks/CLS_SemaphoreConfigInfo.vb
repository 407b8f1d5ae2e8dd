Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A traffic-light configuration (book iSemaphoreConfig), as InternalBooks.CLS_SemaphoreConfigDAL reads and writes it.
    ''' </summary>
    Public Class CLS_SemaphoreConfigInfo
        ''' <summary>
        ''' All Integers start at 0 and UsarAgenda starts False, so a new configuration refers to no
        ''' schedule, workspace or report until assigned.
        ''' </summary>
        Public Property Id As Integer
        Public Property Code As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property ScheduleId As Integer
        Public Property WorkspaceId As Integer
        ''' <summary>
        ''' Green, Yellow and Red each have a filter id, a report id and a description, held as nine
        ''' separate properties rather than one structure per color.
        ''' </summary>
        Public Property GreenFilterId As Integer
        Public Property YellowFilterId As Integer
        Public Property RedFilterId As Integer
        Public Property ReportGreenId As Integer
        Public Property ReportYellowId As Integer
        Public Property ReportRedId As Integer
        Public Property PrincipalReportId As Integer
        Public Property DescriptionGreen As String = String.Empty
        Public Property DescriptionYellow As String = String.Empty
        Public Property DescriptionRed As String = String.Empty
        Public Property UsarAgenda As Boolean
    End Class
End Namespace
