Namespace eBOOK
    ''' <summary>
    ''' Text helpers of the eBook classes (reached unqualified from every eBOOK namespace).
    ''' </summary>
    Public Module ModFunciones

        ''' <summary>
        ''' Text of a value for a SQL literal: every ' doubled, no quotes added (the caller writes
        ''' them). Nothing and DBNull give ""; other values their text as CStr gives it.
        ''' </summary>
        Public Function sqlEscape(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
            Dim text As String
            If TypeOf value Is IConvertible Then
                text = CStr(value)
            Else
                text = value.ToString()
            End If
            Return text.Replace("'", "''")
        End Function

        ''' <summary>A quoted SQL literal: sqlEscape between single quotes.</summary>
        Public Function SqlQuote(ByVal value As Object) As String
            Return "'" & sqlEscape(value) & "'"
        End Function

    End Module
End Namespace
