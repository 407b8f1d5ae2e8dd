Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A page of a template (book TemplatePages_Sist), as InternalBooks.CLS_Template_HDR_Page reads and writes it.
    ''' </summary>
    Public Class CLS_TemplateHeaderPageInfo
        Public Property Id As Integer
        Public Property TemplateId As Integer
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Order As Integer
    End Class
End Namespace
