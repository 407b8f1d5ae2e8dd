Namespace eBOOK.EntityObjects.Facturak
    ''' <summary>
    ''' One payment account of the book RecepcionPagosCuenta, as eBook.DataLayer.Facturak.CLS_CuentaPagoDAL
    ''' reads and writes it: its key, description and ledger account.
    ''' </summary>
    Public Class CLS_CuentaPagoInfo
        Public Property Id As Integer
        Public Property Clave As String = String.Empty
        Public Property Descripcion As String = String.Empty
        Public Property CuentaContable As String = String.Empty
    End Class
End Namespace
