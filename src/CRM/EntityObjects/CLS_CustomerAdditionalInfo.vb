Namespace CRM.EntityObjects
    ''' <summary>
    ''' One additional customer page of the iCRM_AdditionalInfo book, as
    ''' CRM.DataLayer.CLS_CustomerAdditionalDAL reads and writes it.
    ''' </summary>
    Public Class CLS_CustomerAdditionalInfo
        Public Property Id As Integer
        Public Property BookId As Integer
        Public Property PageName As String = String.Empty
        Public Property PageDescription As String = String.Empty
        Public Property RelationFieldName As String = String.Empty
        Public Property RelationType As Integer
        Public Property ViewId As Integer
    End Class
End Namespace
