Namespace eBOOK.EntityObjects
    ''' <summary>
    ''' A key field of a template (DOC_CVE), as CLS_Template and CLS_BookVirtual hand it to CLS_DOC_CVE02.
    ''' FieldType "CONTAINER" marks the fields CLS_Template.VerifyTemplateFields keeps in step.
    ''' </summary>
    Public Class CLS_TemplateFieldInfo
        Public Property TemplateId As Integer
        Public Property SectionType As Char
        Public Property FieldName As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property FieldType As String = String.Empty
        Public Property Coord_X As Integer
        Public Property Coord_Y As Integer
        Public Property TabIndex As Integer
    End Class
End Namespace
