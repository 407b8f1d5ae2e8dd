Namespace eBOOK.EntityObjects.DefaultBooks
    ''' <summary>A product category of the book eProductCategory (eBOOK.DataLayer.DefaultBooks.CLS_ProductCategoryDAO).</summary>
    Public Class CLS_ProductCategoryInfo
        Public Property Id As Integer
        Public Property Code As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Name As String = String.Empty
        ''' <summary>
        ''' 0 until set, so a new category carries no parent id.
        ''' </summary>
        Public Property ParentId As Integer
        ''' <summary>
        ''' False until set, so a new category is inactive.
        ''' </summary>
        Public Property IsActive As Boolean
    End Class
End Namespace
