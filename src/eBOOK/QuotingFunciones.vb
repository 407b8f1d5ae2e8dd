Namespace eBOOK
    ''' <summary>
    ''' For the classes whose SQL puts Funciones.sqlEscape's result bare where a text literal stands:
    ''' they import this class as Funciones, so that sqlEscape gives the quoted literal (ModFunciones.SqlQuote).
    ''' </summary>
    Public NotInheritable Class QuotingFunciones
        Private Sub New()
        End Sub

        Public Shared Function sqlEscape(ByVal value As Object) As String
            Return SqlQuote(value)
        End Function
    End Class
End Namespace
