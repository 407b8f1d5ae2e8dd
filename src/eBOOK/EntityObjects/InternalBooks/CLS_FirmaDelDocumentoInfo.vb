Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One signature of a document (book iFirmaDelDocumento), as InternalBooks/CLS_FirmaDelDocumentoDAL reads and writes it.</summary>
    Public Class CLS_FirmaDelDocumentoInfo
        ''' <summary>
        ''' Id, DocId and DocumentoBookId are separate Integers, all 0 until assigned.
        ''' </summary>
        Public Property Id As Integer
        Public Property FechaFirmado As Date
        Public Property GrupoFirmante As Integer
        Public Property Iniciales As String = String.Empty
        Public Property DocId As Integer
        Public Property Ciclo As Integer
        Public Property FirmaEncriptada As String = String.Empty
        Public Property Cancelada As Boolean
        ''' <summary>
        ''' Each Date starts at Date.MinValue, so an uncancelled or unreturned signature still holds
        ''' a date here. Read Cancelada and Devuelto rather than the dates to tell the states apart.
        ''' </summary>
        Public Property FechaCancelacion As Date
        Public Property GrupoOrden As Integer
        Public Property DocumentoBookId As Integer
        Public Property Devuelto As Boolean
        Public Property FechaDevolucion As Date
    End Class
End Namespace
