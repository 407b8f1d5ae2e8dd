Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One field shown by a tree-view configuration (book TreeStructFields_Sist), as InternalBooks/CLS_BookTreeStructFields reads and writes it.</summary>
    Public Class CLS_BookTreeStructFieldInfo
        Public Property Id As Integer
        Public Property TreeCfgId As Integer
        Public Property FieldName As String = String.Empty
        Public Property FieldDescription As String = String.Empty
        Public Property Order As Integer
    End Class
End Namespace
