Namespace eBOOK.DataLayer.InternalBooks
    ''' <summary>The documents book that signature cycles sign (CLS_FirmaDelDocumentoDAL).</summary>
    Public Class CLS_DocumentoDAL
        Public Const BookName As String = "iDocumento"
    End Class
End Namespace
