''' <summary>
''' Hidden strings: the code's owner hid these texts behind numeric keys. a(id) gives the key's
''' decimal text unchanged; nothing here decodes them.
''' </summary>
Public NotInheritable Class p

    Private Sub New()
    End Sub

    Public Shared Function a(ByVal id As Integer) As String
        Return id.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
