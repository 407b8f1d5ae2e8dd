Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>A relation of a template control: the book field that feeds the template prompt.</summary>
    Public Class CLS_ComplementaryTemplateControlRelationInfo
        Public Property BookSourceField As String = String.Empty
        Public Property TargetPrompt As String = String.Empty

        Public Sub New(ByVal BookSourceField As String, ByVal TargetPrompt As String)
            Me.BookSourceField = BookSourceField
            Me.TargetPrompt = TargetPrompt
        End Sub
    End Class
End Namespace
