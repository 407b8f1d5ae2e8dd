' Stand-in for Microsoft SQL Server: the TCP listener on 127.0.0.1 that gives every client connection
' its own thread and its own ISqlSession, disposed when the connection closes.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace SqlServerStandIn

    Friend Class TdsListener
        Private ReadOnly _requestedPort As Integer
        Private ReadOnly _openSession As Func(Of ISqlSession)
        Private ReadOnly _clients As New List(Of TcpClient)
        Private ReadOnly _workers As New List(Of Thread)
        Private _listener As TcpListener
        Private _lastSpid As Integer = 50

        Public Sub New(port As Integer, openSession As Func(Of ISqlSession))
            _requestedPort = port
            _openSession = openSession
        End Sub

        ''' <summary>The port listened on (the one given, or the free one taken for port 0).</summary>
        Public ReadOnly Property Port As Integer
            Get
                If _listener Is Nothing Then Return _requestedPort
                Return CType(_listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public Sub Start()
            _listener = New TcpListener(IPAddress.Loopback, _requestedPort)
            _listener.Start()
            Dim listener = _listener
            Dim acceptor As New Thread(Sub() AcceptLoop(listener)) With {.IsBackground = True, .Name = "TDS listener"}
            acceptor.Start()
        End Sub

        ''' <summary>Stops listening, closes the connections and waits for their sessions to be disposed (aborting any still busy).</summary>
        Public Sub [Stop]()
            If _listener IsNot Nothing Then _listener.Stop()
            Dim workers As List(Of Thread)
            SyncLock _clients
                For Each client In _clients
                    client.Close()
                Next
                _clients.Clear()
                workers = New List(Of Thread)(_workers)
            End SyncLock
            ' A session still busy (a statement that runs on after its client gave up) is ended with the server.
            For Each worker In workers
                If Not worker.Join(5000) Then worker.Abort()
            Next
        End Sub

        Private Sub AcceptLoop(listener As TcpListener)
            Do
                Dim client As TcpClient
                Try
                    client = listener.AcceptTcpClient()
                Catch ex As SocketException
                    Return
                Catch ex As ObjectDisposedException
                    Return
                Catch ex As InvalidOperationException
                    Return
                End Try
                Dim spid = Interlocked.Increment(_lastSpid)
                Dim worker As New Thread(Sub() Serve(client, spid)) With {.IsBackground = True, .Name = "TDS connection " & spid}
                SyncLock _clients
                    _clients.Add(client)
                    _workers.Add(worker)
                End SyncLock
                worker.Start()
            Loop
        End Sub

        Private Sub Serve(client As TcpClient, spid As Integer)
            Try
                client.NoDelay = True
                Using session = _openSession()
                    Dim connection As New TdsConnection(client.GetStream(), session, spid)
                    connection.Run()
                End Using
            Catch ex As Exception
                ' the client went away, or the listener was stopped
            Finally
                SyncLock _clients
                    _clients.Remove(client)
                    _workers.Remove(Thread.CurrentThread)
                End SyncLock
                client.Close()
            End Try
        End Sub
    End Class

End Namespace
