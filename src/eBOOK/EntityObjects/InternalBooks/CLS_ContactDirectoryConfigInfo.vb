Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One contact-directory configuration, as InternalBooks/CLS_ContactDirectoryConfigDAL reads and writes it.</summary>
    Public Class CLS_ContactDirectoryConfigInfo
        ''' <summary>
        ''' A new instance has Id and BookId at 0, empty strings and IsPublic False; nothing here
        ''' checks that BookId names an existing book.
        ''' </summary>
        Public Property Id As Integer
        Public Property BookId As Integer
        Public Property Code As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property IsPublic As Boolean
    End Class
End Namespace
