Namespace CHK_NET.EntityObjects
    ''' <summary>
    ''' A licence as CHK_NET.DataLayer.CLS_LocalLicense.SaveDbMinetraLocal copies it into the
    ''' DbMinetra table dbminetra_local.
    ''' </summary>
    Public Class CLS_LicenseInfo
        Public Property SerialKey As String = String.Empty
        Public Property MaximumProjects As Integer
        Public Property MaximumUsers As Integer
        Public Property ExpirationDate As DateTime
    End Class
End Namespace
