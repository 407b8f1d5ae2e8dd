Namespace Welravia.EntityObjects
    ''' <summary>
    ''' One task list (TASKLIST_HDR row), as Welravia.DataLayer.CLS_TASKLIST_HDR reads and writes it.
    ''' </summary>
    Public Class CLS_TaskListInfo
        Public Property Id As Integer
        Public Property Code As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property EnabledStatus As Boolean
        Public Property CreationDate As Date
        Public Property CreationUser As String = String.Empty
        Public Property CurrentStep As Integer
        Public Property IsSilenceMode As Boolean
    End Class
End Namespace
