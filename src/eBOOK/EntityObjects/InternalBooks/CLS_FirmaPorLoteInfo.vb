Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One batch of signed documents (book iFirmasPorLote header), with its documents, as InternalBooks/CLS_FirmasPorLoteDAL reads and writes it.</summary>
    Public Class CLS_FirmaPorLoteInfo
        Public Property Id As Integer
        Public Property ClaveLote As String = String.Empty
        Public Property DescripcionLote As String = String.Empty
        Public Property FechaFirmado As Date
        Public Property FolioLote As Integer
        Public Property CicloFirmaId As Integer
        Public Property Paso As Integer
        Public Property Detalle As New List(Of CLS_FirmasPorLoteDETInfo)
    End Class
End Namespace
