Namespace Welravia.DataLayer
    ''' <summary>
    ''' A text literal for the SQL of this folder: sqlEscape only doubles the quotes inside a value,
    ''' so the statements that concatenate its result (or a date) put it between quotes here.
    ''' </summary>
    Friend Module SqlLiteral
        Friend Function Quoted(ByVal Text As String) As String
            Return "'" & Text & "'"
        End Function
    End Module
End Namespace
