Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One tab of an integrator (book iIntegradorPestanas), as InternalBooks/CLS_IntegradorPestanasDAL reads and writes it.</summary>
    Public Class CLS_IntegradorPestanasInfo
        ''' <summary>How the tab's book is related to the integrator's, stored as its number (TIPORELACION).</summary>
        Public Enum eRelationType
            Ninguna
        End Enum

        Public Property Id As Integer
        Public Property BookId As Integer
        Public Property PageName As String = String.Empty
        Public Property PageDescription As String = String.Empty
        Public Property RelationFieldName As String = String.Empty
        Public Property RelationType As eRelationType
        Public Property IdConfiguracion As Integer
        Public Property ViewId As Integer
        Public Property OrderIndex As Integer
        Public Property CampoPadreRelacional As String = String.Empty
    End Class
End Namespace
