' Holds one template filter field's settings as auto-implemented properties with no behaviour of
' their own. String properties start as String.Empty, Ask and Obligatorio start as False, and the
' remaining Integer and Boolean properties keep their type defaults until a caller sets them.
Namespace eBOOK.DataLayer

    Public Class CLS_TemplateFilters_Detail

        Public Property Id As Integer
        Public Property VariableName As String = String.Empty
        Public Property Concatena As String = String.Empty
        Public Property FieldName As String = String.Empty
        Public Property FieldDescription As String = String.Empty
        Public Property FieldBookType As String = String.Empty
        Public Property SectionType As String = String.Empty
        Public Property [Operator] As String = String.Empty
        Public Property DefValue As String = String.Empty
        Public Property Ask As Boolean = False
        Public Property EnvironmentVariable As Integer
        Public Property SoloLectura As Boolean
        Public Property Obligatorio As Boolean = False
        Public Property FieldHelpId As Integer

    End Class

End Namespace
