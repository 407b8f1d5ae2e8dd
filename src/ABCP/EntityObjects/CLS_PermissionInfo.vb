Namespace ABCP.EntityObjects
    ''' <summary>
    ''' One tca_permission row (a permission of a system), as ABCP.DataLayer.CLS_Permission reads and writes it.
    ''' </summary>
    Public Class CLS_PermissionInfo
        Public Property Id As Integer
        Public Property SystemId As Integer
        Public Property Index As Integer
        Public Property Description As String = String.Empty
    End Class
End Namespace
