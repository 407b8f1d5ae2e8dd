Namespace ABCP.EntityObjects
    ''' <summary>
    ''' One membership of a user in a group (ABCP_RELGROUPUSER), as ABCP.DataLayer.CLS_RelGroupUser
    ''' reads and writes it. STATUS is stored as the number of eStatus.
    ''' </summary>
    Public Class CLS_RelGroupUserInfo
        Public Enum eStatus As Integer
            Inactive = 0
            Active = 1
        End Enum

        Public Property Id As Integer
        Public Property GroupId As Integer
        Public Property UserId As Integer
        Public Property Status As eStatus
        Public Property CreateDate As Date
        Public Property CreateUser As String = String.Empty
    End Class
End Namespace
