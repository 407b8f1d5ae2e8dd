Namespace eBOOK.DataLayer.DefaultBooks
    ''' <summary>
    ''' Column names of the activity book (DefaultBooks.None.Activity).
    ''' </summary>
    Public NotInheritable Class Activity
        ''' <summary>Column that holds the name.</summary>
        Public Shared NameField As String = "Nombre"

        Private Sub New()
        End Sub
    End Class
End Namespace
