Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One catalogue configuration (book iCatalogoConfig), as InternalBooks/CLS_CatalogoConfigDAL reads and writes it.</summary>
    Public Class CLS_CatalogoConfigInfo
        Public Property Id As Int32
        Public Property Code As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property IdCatalog As Int32
        Public Property IdTreeConfig As Int32
    End Class
End Namespace
