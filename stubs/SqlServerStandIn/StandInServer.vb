' Stand-in for Microsoft SQL Server: the server as a whole, a TDS listener on 127.0.0.1 whose
' connections each get a session of the T-SQL engine that keeps every database in a SQLite file.
' Used by Program (the command line) and in-process by the tests.
Imports System.IO

Namespace SqlServerStandIn

    Public Class StandInServer
        Private ReadOnly _engine As SqlEngine
        Private ReadOnly _listener As TdsListener

        ''' <param name="port">TCP port on 127.0.0.1; 0 takes a free one (see <see cref="Port"/>).</param>
        ''' <param name="dataFolder">Folder of the databases' SQLite files.</param>
        ''' <param name="defaultDateFormat">Date order for dates written as text until SET DATEFORMAT (mdy, dmy, ymd, ...).</param>
        Public Sub New(port As Integer, dataFolder As String, Optional defaultDateFormat As String = "mdy")
            Directory.CreateDirectory(dataFolder)
            _engine = New SqlEngine(dataFolder, defaultDateFormat)
            _listener = New TdsListener(port, Function() _engine.OpenSession())
        End Sub

        ''' <summary>The port listened on; after Start the real one when 0 was given.</summary>
        Public ReadOnly Property Port As Integer
            Get
                Return _listener.Port
            End Get
        End Property

        Public Sub Start()
            _listener.Start()
        End Sub

        Public Sub [Stop]()
            _listener.Stop()
            Dim disposable = TryCast(_engine, IDisposable)
            If disposable IsNot Nothing Then disposable.Dispose()
        End Sub
    End Class

End Namespace
