Namespace eBOOK.EntityObjects
    ''' <summary>
    ''' A document template (CONF_DOC). CLS_CONF_DOC stores its type, TIPO_DOC, as the number of eType.
    ''' </summary>
    Public Class CLS_TemplateInfo
        Public Enum eType
            Template = 0
        End Enum
    End Class
End Namespace
