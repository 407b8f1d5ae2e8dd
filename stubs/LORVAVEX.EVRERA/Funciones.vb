' Stand-in for the maker's EVRERA library: its Funciones module, handing on to the PROCNASA
' stand-in's Funciones.
Public Module Funciones

    ''' <summary>Text of a value for a SQL literal: every ' doubled, no quotes added (the caller writes them).</summary>
    Public Function sqlEscape(ByVal Value As Object) As String
        Return Global.LORVAVEX.PROCNASA.Funciones.sqlEscape(Value)
    End Function

End Module
