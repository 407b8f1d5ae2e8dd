Namespace eBook.DataLayer
    ''' <summary>CLS_Template's constructors: a new template, or the CONF_DOC row of Cve_Doc.</summary>
    Partial Public Class CLS_Template

        Public Sub New()
        End Sub

        Public Sub New(ByVal Cve_Doc As Integer)
            MyBase.New(Cve_Doc)
        End Sub

    End Class
End Namespace
