Namespace eBOOK.DataLayer.DefaultBooks.Resources
    ''' <summary>
    ''' SQL texts of the branch book (Sucursal); {0} is the header table.
    ''' </summary>
    Public NotInheritable Class Queries
        ''' <summary>{1} is the branch's ID.</summary>
        Public Const SelectId As String = "SELECT * FROM {0} WHERE ID = {1}"
        ''' <summary>{1} is the filter text.</summary>
        Public Const SelectWhere As String = "SELECT * FROM {0} WHERE {1}"
        ''' <summary>The branches the book has numbered (the last term of FindBy's filter).</summary>
        Public Const ActiveFilter As String = "ID > 0"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Messages of the branch book (Sucursal).
    ''' </summary>
    Public NotInheritable Class ExceptionMessages
        ''' <summary>{0} is the book's name.</summary>
        Public Const NotGetTableName As String = "El libro {0} no tiene tabla de encabezados registrada."

        Private Sub New()
        End Sub
    End Class
End Namespace
