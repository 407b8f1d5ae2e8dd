Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One document of a signature batch (book iFirmasPorLote detail).</summary>
    Public Class CLS_FirmasPorLoteDETInfo
        Public Property IdLote As Integer
        Public Property IdDocumento As Integer
        Public Property Devuelto As Boolean
    End Class
End Namespace
