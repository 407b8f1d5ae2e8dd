' Stand-in for Microsoft SQL Server: the clock of GETDATE()/GETUTCDATE(), which return datetime
' values, so the time is in 1/300 s steps (read back over TDS it is the same value).

Namespace SqlServerStandIn

    Friend Module DatetimeClock

        ''' <summary>The time rounded to datetime's 1/300 s steps, then to the millisecond as SqlDateTime shows it.</summary>
        Friend Function AsDatetime(d As DateTime) As DateTime
            Dim steps = Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)
            Return d.Date.AddMilliseconds(Math.Floor(steps / 0.3 + 0.5))
        End Function

    End Module

End Namespace
