Namespace CHK_NET.EntityObjects
    ''' <summary>
    ''' One satellite program of MINETRA_SATELLITES, as CHK_NET.DataLayer.CLS_SatelliteDAL reads it:
    ''' the serial key and expiration date come back decrypted.
    ''' </summary>
    Public Class CLS_SatelliteInfo
        Public Property ProgramCode As String = String.Empty
        Public Property SerialKey As String = String.Empty
        Public Property CreationDate As Date
        Public Property IsActive As Boolean
        Public Property ExpirationDate As Date
        Public Property Version As String = String.Empty
    End Class
End Namespace
