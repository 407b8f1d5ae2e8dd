Namespace eBOOK.DataLayer
    ' The constructors of CLS_Report: FindBy builds each report from its id.
    Partial Public Class CLS_Report

        Public Sub New()
        End Sub

        Public Sub New(ByVal Id As Integer)
            MyBase.New(Id)
        End Sub

    End Class
End Namespace
