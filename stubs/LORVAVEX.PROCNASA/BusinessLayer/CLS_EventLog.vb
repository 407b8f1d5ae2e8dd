' Stand-in for the maker's PROCNASA library: BusinessLayer.CLS_EventLog. Mono has no Windows event
' log, so entries go to the standard error stream.
Imports System.Diagnostics

Namespace BusinessLayer

    Public NotInheritable Class CLS_EventLog

        Public Shared Sub WriteToEventLog(ByVal Message As String, ByVal Title As String, ByVal EntryType As EventLogEntryType, ByVal Source As String)
            Console.Error.WriteLine(String.Format("[{0:yyyy-MM-dd HH:mm:ss}] {1} {2} - {3}: {4}", Now, Source, EntryType, Title, Message))
        End Sub

    End Class

End Namespace
