Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' One special event of a book (internal book iSpecialEvent_Sist), as
    ''' eBOOK.DataLayer.InternalBooks.CLS_BookSpecialEvent reads and writes it. A new instance's
    ''' values mean "no filter" to FindBy.
    ''' </summary>
    Public Class BookSpecialEventInfo
        ''' <summary>Document number (num_doc) of the event's row.</summary>
        Public Property Id As Integer
        Public Property BookId As Integer
        Public Property ViewId As Integer
        Public Property EventTypeId As Integer
        Public Property xBookDelegateName As String = String.Empty
        Public Property InParameters As String = String.Empty
        Public Property OutParameters As String = String.Empty
    End Class
End Namespace
