Namespace CHK_NET.EntityObjects
    ''' <summary>
    ''' The local licence record of DBMINETRA_CLIENT_INFO, as CHK_NET.DataLayer.CLS_LocalLicense
    ''' reads and writes it; every field is stored encrypted and held here decrypted.
    ''' </summary>
    Public Class CLS_LocalLicenseInfo
        Public Property ClientId As String = String.Empty
        Public Property ClientType As String = String.Empty
        Public Property ExpirationDate As Date
        Public Property LastVerification As Date
        Public Property IsLibrary As Boolean
        Public Property LicenseCode As String = String.Empty
        Public Property LicenseId As String = String.Empty
        Public Property LicenseStatus As String = String.Empty
        Public Property LicenseType As String = String.Empty
        Public Property MaxProjects As String = String.Empty
        Public Property MaxUsers As String = String.Empty
        Public Property ProductVersion As String = String.Empty
        Public Property ProjectId As String = String.Empty
        Public Property ProjectName As String = String.Empty
    End Class
End Namespace
