Namespace Welravia.EntityObjects
    ''' <summary>
    ''' One option type (RE0040 row), as Welravia.DataLayer.CLS_EXEC02 reads and writes it.
    ''' </summary>
    Public Class CLS_OptionTypeInfo
        Public Property Id As Integer
        Public Property OptionType As String = String.Empty
        Public Property Path As String = String.Empty
        Public Property Icon As String = String.Empty
    End Class
End Namespace
