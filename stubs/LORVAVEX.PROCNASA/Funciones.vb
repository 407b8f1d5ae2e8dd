' Stand-in for the maker's PROCNASA library: the Funciones module (SQL text escaping, the reversible
' password encoding and the activity log).
Imports System.IO

Public Module Funciones

    ''' <summary>File, next to the running application, that push_bitacora_ appends to.</summary>
    Private Const BitacoraFile As String = "bitacora.log"

    ''' <summary>
    ''' Text of a value for a SQL literal: every ' doubled, no quotes added (the caller writes them).
    ''' Nothing and DBNull give ""; other values their text as CStr gives it (enums as their number).
    ''' </summary>
    Public Function sqlEscape(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return String.Empty
        Dim text As String
        If TypeOf Value Is IConvertible Then
            text = CStr(Value)
        Else
            text = Value.ToString()
        End If
        Return text.Replace("'", "''")
    End Function

    ''' <summary>Encodes a password for storage; Decodifica_ gives it back.</summary>
    Public Function Codifica_(ByVal Text As String) As String
        Return DataCipher.EncryptText(Text)
    End Function

    ''' <summary>Decodes what Codifica_ gave.</summary>
    Public Function Decodifica_(ByVal Text As String) As String
        Return DataCipher.DecryptText(Text)
    End Function

    ''' <summary>
    ''' Appends an entry (time, user's login and initials, entry type, text) to bitacora.log in the
    ''' application's base directory.
    ''' </summary>
    Public Sub push_bitacora_(ByVal Usuario As Classes.CLS_USUARIO, ByVal Text As String, ByVal Tipo As Integer)
        Dim path As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, BitacoraFile)
        Dim login As String = String.Empty
        Dim iniciales As String = String.Empty
        If Usuario IsNot Nothing Then
            login = Usuario.Login
            iniciales = Usuario.Iniciales
        End If
        Dim entry As String = String.Format("[{0:yyyy-MM-dd HH:mm:ss}] {1} ({2}) {3}{4}{5}{4}{4}", Now, login, iniciales, Tipo, Environment.NewLine, Text)
        File.AppendAllText(path, entry)
    End Sub

End Module
