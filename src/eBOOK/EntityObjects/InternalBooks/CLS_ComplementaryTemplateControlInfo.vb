Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One extra control placed on a template (book CompControls_Sist), with its relations, as InternalBooks/CLS_ComplementaryTemplateControls reads and writes it.</summary>
    Public Class CLS_ComplementaryTemplateControlInfo
        Public Property Id As Integer
        Public Property ControlType As Integer
        Public Property Name As String = String.Empty
        Public Property Caption As String = String.Empty
        Public Property CoordX As Short
        Public Property CoordY As Short
        Public Property TemplateId As Integer
        Public Property PageIndex As Short
        Public Property Height As Short
        Public Property Width As Short
        Public Property SourceType As Integer
        Public Property SourceId As Integer
        Public Property TabIndex As Integer
        Public Property Relations As List(Of CLS_ComplementaryTemplateControlRelationInfo)
    End Class
End Namespace
