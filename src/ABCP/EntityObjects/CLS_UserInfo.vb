Namespace ABCP.EntityObjects
    ''' <summary>
    ''' One user of the Pass database (tbl_USUARIO), as ABCP.DataLayer.CLS_User reads and writes it.
    ''' The String members start empty because FindBy compares them, trimmed, with a new instance's.
    ''' </summary>
    Public Class CLS_UserInfo
        Public Property Id As Integer
        Public Property ChiefId As Integer
        Public Property Code As String = String.Empty
        Public Property Days As String = String.Empty
        Public Property Email As String = String.Empty
        Public Property InitialDay As Short
        Public Property FinalDay As Short
        Public Property InitialHour As Date
        Public Property FinalHour As Date
        Public Property Initials As String = String.Empty
        Public Property Level As Integer
        Public Property Login As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Password As String = String.Empty
        Public Property PositionId As Integer
        Public Property UseMail As Boolean
    End Class
End Namespace
