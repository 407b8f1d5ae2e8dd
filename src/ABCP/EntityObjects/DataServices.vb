Namespace ABCP.EntityObjects
    ''' <summary>
    ''' SQL shared by the ABCP data classes.
    ''' </summary>
    Public NotInheritable Class DataServices
        ''' <summary>Returns, as a scalar, the identity the last INSERT of the batch made.</summary>
        Public Const SQLServerGetIdenttyScript As String = "SELECT SCOPE_IDENTITY()"
    End Class
End Namespace
