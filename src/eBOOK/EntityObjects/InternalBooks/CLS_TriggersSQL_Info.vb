Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A SQL trigger definition on a book's table (book iTriggersSQL), as InternalBooks.CLS_TriggersSQL_DAL reads, writes and deploys it; the IsTrigger* flags are 1 or 0.
    ''' </summary>
    Public Class CLS_TriggersSQL_Info
        Public Property Id As Integer
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Code As String = String.Empty
        Public Property TriggerScript As String = String.Empty
        Public Property BookNameTrigger As String = String.Empty
        Public Property IsTriggerInserted As Integer
        Public Property IsTriggerUpdated As Integer
        Public Property IsTriggerDeleted As Integer
    End Class
End Namespace
