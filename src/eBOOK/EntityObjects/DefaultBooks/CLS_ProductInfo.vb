Namespace eBOOK.EntityObjects.DefaultBooks
    ''' <summary>A product of the book eProduct (eBOOK.DataLayer.DefaultBooks.CLS_ProductDAO).</summary>
    Public Class CLS_ProductInfo
        Public Property Id As Integer
        Public Property CategoryId As Integer
        Public Property Code As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Name As String = String.Empty
        ''' <summary>
        ''' Tax, Price, PrecioMinimo, PrecioMaximo, IEPS and Descuento are Decimal, held exactly in
        ''' base 10, and start at 0.
        ''' </summary>
        Public Property Tax As Decimal
        Public Property Price As Decimal
        Public Property CurrencyId As Integer
        Public Property BarCode As String = String.Empty
        Public Property MeasureUnit As String = String.Empty
        Public Property AccountNumber As String = String.Empty
        ''' <summary>
        ''' Held as text, not as a number, and starts as String.Empty.
        ''' </summary>
        Public Property FactorConversion As String = String.Empty
        Public Property ClaveIngrediente As String = String.Empty
        ''' <summary>
        ''' Set independently; the class does not keep PrecioMinimo at or below PrecioMaximo.
        ''' </summary>
        Public Property PrecioMinimo As Decimal
        Public Property PrecioMaximo As Decimal
        Public Property IEPS As Decimal
        ''' <summary>
        ''' An Integer, not a Boolean, and starts at 0.
        ''' </summary>
        Public Property AfectaExistencia As Integer
        Public Property ClaveProdServ As String = String.Empty
        Public Property ClaveUnidad As String = String.Empty
        Public Property Descuento As Decimal
        ''' <summary>
        ''' A Boolean here, while CLS_ClientInfo holds a property of the same name as an Integer.
        ''' </summary>
        Public Property ValidaCtaContable As Boolean
        Public Property RFCProveedor As String = String.Empty
        Public Property RazonSocialProveedor As String = String.Empty
    End Class
End Namespace
