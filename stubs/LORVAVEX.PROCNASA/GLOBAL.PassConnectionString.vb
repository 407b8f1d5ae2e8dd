' Stand-in for the maker's PROCNASA library: [GLOBAL].PassConnectionString, for code that reads it
' bare through an import of the [GLOBAL] module (ABCP.DataLayer.CLS_System).

Partial Public Module [GLOBAL]

    ''' <summary>CONFIG.PassConnectionString; Nothing while CONFIG is Nothing.</summary>
    Public ReadOnly Property PassConnectionString As String
        Get
            If CONFIG Is Nothing Then Return Nothing
            Return CONFIG.PassConnectionString
        End Get
    End Property

End Module
