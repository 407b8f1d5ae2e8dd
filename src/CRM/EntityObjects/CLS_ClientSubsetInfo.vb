Namespace CRM.EntityObjects
    ''' <summary>
    ''' One client subset of the iCRM_ClientSubset book (Campo1..Campo3), as
    ''' CRM.DataLayer.CLS_ClientSubsetDAL reads and writes it.
    ''' </summary>
    Public Class CLS_ClientSubsetInfo
        Public Property Id As Integer
        Public Property Nombre As String = String.Empty
        Public Property Descripcion As String = String.Empty
        Public Property Sentencia As String = String.Empty
    End Class
End Namespace
