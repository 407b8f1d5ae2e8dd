Namespace eBOOK.DataLayer.DefaultBooks
    Partial Public Class State
        ''' <summary>Column of the state's id (the document number the book gives it).</summary>
        Public Shared IdField As String = "Id"
    End Class
End Namespace
