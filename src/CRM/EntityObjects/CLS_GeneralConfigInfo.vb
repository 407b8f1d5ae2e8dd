Namespace CRM.EntityObjects
    ''' <summary>
    ''' The CRM settings row of the CRM_GeneralConfig book, as CRM.DataLayer.CLS_GeneralConfigDAL reads
    ''' and writes it.
    ''' </summary>
    Public Class CLS_GeneralConfigInfo
        Public Property Id As Integer
        Public Property ClientNextCode As String = String.Empty
        Public Property AllowFrontReplication As Boolean
    End Class
End Namespace
