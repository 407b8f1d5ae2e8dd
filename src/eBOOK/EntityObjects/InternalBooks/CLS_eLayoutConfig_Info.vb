Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A file layout (book eLayoutConfig), as InternalBooks.CLS_eLayoutConfig_DAL reads and writes it.
    ''' </summary>
    Public Class CLS_eLayoutConfig_Info
        Public Property Id As Integer
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property FileExtention As String = String.Empty
        Public Property SeparationType As Integer
        Public Property Separator As String = String.Empty
        Public Property EndLine As String = String.Empty
        Public Property DecimalSeparator As String = String.Empty
    End Class
End Namespace
