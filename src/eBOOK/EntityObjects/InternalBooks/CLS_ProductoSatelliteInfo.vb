Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A satellite product (book and DbMinetra table ProductoSatelite), as InternalBooks.CLS_ProductoSatelliteDAL reads and writes it.
    ''' </summary>
    Public Class CLS_ProductoSatelliteInfo
        Public Property Id As Integer
        Public Property Name As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property URL As String = String.Empty
        Public Property ExeFile As String = String.Empty
        Public Property Icon As String = String.Empty
        Public Property ExpirationDate As Date
        Public Property InstallationDate As Date
        Public Property License As String = String.Empty
    End Class
End Namespace
