Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One field of an OLAP cube, as InternalBooks/CLS_OLAPCubeFieldCfg reads and writes it.</summary>
    Public Class CLS_OLAPCubeFieldsCfgInfo
        Public Property Id As Integer
        Public Property OLAPCubeId As Integer
        Public Property FieldName As String = String.Empty
        Public Property Caption As String = String.Empty
        Public Property Width As Integer
        Public Property formatString As String = String.Empty
        Public Property formatType As Integer
        Public Property area As Integer
    End Class
End Namespace
