Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A schedule configuration (book iScheduleConfig), as InternalBooks.CLS_ScheduleConfigDAL reads and writes it; BookId is the book that holds its appointments.
    ''' </summary>
    Public Class CLS_ScheduleConfigInfo
        ''' <summary>
        ''' Every Integer here starts at 0, so a new configuration has no BookId, help, report or
        ''' mail-template reference until one is assigned.
        ''' </summary>
        Public Property Id As Integer
        Public Property BookId As Integer
        Public Property Code As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property ViewName As String = String.Empty
        ''' <summary>
        ''' Help1Id to Help3Id, ReportId1 to ReportId3 and MailTemplateId1 to MailTemplateId3 are
        ''' separate properties, not arrays, so code that walks them must name each one.
        ''' </summary>
        Public Property Help1Id As Integer
        Public Property Help2Id As Integer
        Public Property Help3Id As Integer
        Public Property IsPublic As Boolean
        Public Property SeguimientoAlTerminar As Boolean
        Public Property Notificar As Boolean
        Public Property CampoFiltroHelp2 As String = String.Empty
        Public Property ValorFiltroHelp2 As String = String.Empty
        Public Property FiltroCadenaHelp2 As String = String.Empty
        Public Property ReportId1 As Integer
        Public Property ReportId2 As Integer
        Public Property ReportId3 As Integer
        Public Property MailTemplateId1 As Integer
        Public Property MailTemplateId2 As Integer
        Public Property MailTemplateId3 As Integer
        ''' <summary>
        ''' EsAvanzada is a String, not a Boolean like IsPublic or Notificar, and it starts empty.
        ''' </summary>
        Public Property EsAvanzada As String = String.Empty
    End Class
End Namespace
