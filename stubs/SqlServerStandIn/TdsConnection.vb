' Stand-in for Microsoft SQL Server: one client connection of the TDS listener. Reads request messages
' (PRELOGIN, LOGIN7, SQL batch, RPC, attention, transaction manager), hands them to the connection's
' ISqlSession and sends the replies in packets of the negotiated size.
Imports System.Collections.Generic
Imports System.IO

Namespace SqlServerStandIn

    ''' <summary>
    ''' Serves one client connection one request at a time: Run reads a whole message, dispatches it
    ''' by type and sends a single reply split into packets, switching to the LOGIN7 packet size
    ''' only after the login reply has gone out. Batches and RPCs go through Execute, which writes
    ''' the results as tokens and reports database and transaction changes through
    ''' WriteStateChanges, which numbers the transactions itself.
    ''' </summary>
    Friend Class TdsConnection
        Private Const ReplyType As Byte = 4
        Private Const ProcIdExecuteSql As Integer = 10

        Private ReadOnly _stream As Stream
        Private ReadOnly _session As ISqlSession
        Private ReadOnly _spid As Integer
        Private _packetSize As Integer = 4096
        ''' <summary>The packet size LOGIN7 asked for, used from the reply after the login on.</summary>
        Private _negotiatedPacketSize As Integer = 4096
        Private _packetId As Integer = 1
        Private _loginDatabase As String = "master"
        ''' <summary>Descriptor of the open transaction as the client knows it (0: none).</summary>
        Private _transactionId As Long
        Private _lastTransactionId As Long

        Public Sub New(stream As Stream, session As ISqlSession, spid As Integer)
            _stream = stream
            _session = session
            _spid = spid
        End Sub

        ''' <summary>Serves requests until the client closes the connection.</summary>
        Public Sub Run()
            Do
                Dim messageType As Byte
                Dim status As Byte
                Dim message = ReadMessage(messageType, status)
                If message Is Nothing Then Return
                Dim w As New TdsWriter
                Try
                    ' RESETCONNECTION (0x08) / RESETCONNECTIONSKIPTRAN (0x10): a pooled connection taken again
                    If (status And &H18) <> 0 Then ResetSession((status And &H10) <> 0)
                    Select Case messageType
                        Case &H12
                            Send(ReplyType, PreLoginReply())
                            Continue Do
                        Case &H10 : Login(message, w)
                        Case 1 : SqlBatch(message, w)
                        Case 3 : Rpc(message, w)
                        ' An attention only gets its DONE acknowledgement here, because the
                        ' previous request has already run to the end before this message is read.
                        ' SQL Server instead cancels the batch that is still running.
                        Case 6 : w.Done(TdsWriter.TokenDone, TdsWriter.DoneAttention, 0, 0)
                        Case 14 : TransactionRequest(message, w)
                        Case Else
                            w.Message(&HAA, 50000, 16, String.Format("The stand-in does not accept TDS messages of type {0}.", messageType), "")
                            w.Done(TdsWriter.TokenDone, TdsWriter.DoneError, 0, 0)
                    End Select
                Catch ex As Exception
                    w = New TdsWriter
                    w.Message(&HAA, 50000, 16, ex.Message, "")
                    w.Done(TdsWriter.TokenDone, TdsWriter.DoneError, 0, 0)
                End Try
                w.Finish()
                Send(ReplyType, w.ToArray())
                If messageType = &H10 Then _packetSize = _negotiatedPacketSize
            Loop
        End Sub

#Region "Packets"

        ''' <summary>One whole message (its packets up to end-of-message), or Nothing when the client closed.</summary>
        Private Function ReadMessage(ByRef messageType As Byte, ByRef status As Byte) As Byte()
            Dim body As New MemoryStream
            Dim first = True
            Do
                Dim header = ReadExactly(8)
                If header Is Nothing Then Return Nothing
                If first Then
                    messageType = header(0)
                    status = header(1)
                    first = False
                End If
                Dim length = (CInt(header(2)) << 8) Or header(3)
                If length > 8 Then
                    Dim data = ReadExactly(length - 8)
                    If data Is Nothing Then Return Nothing
                    body.Write(data, 0, data.Length)
                End If
                If (header(1) And 1) <> 0 Then
                    ' IGNORE (0x02) with end-of-message: the client dropped the request (it sends attention next)
                    If (header(1) And 2) = 0 Then Return body.ToArray()
                    body.SetLength(0)
                    first = True
                End If
            Loop
        End Function

        Private Function ReadExactly(count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim done = 0
            Do While done < count
                Dim n = _stream.Read(buffer, done, count - done)
                If n <= 0 Then Return Nothing
                done += n
            Loop
            Return buffer
        End Function

        Private Sub Send(messageType As Byte, payload As Byte())
            Dim room = _packetSize - 8
            Dim offset = 0
            Do
                Dim n = Math.Min(room, payload.Length - offset)
                Dim last = offset + n >= payload.Length
                Dim packet(n + 7) As Byte
                packet(0) = messageType
                packet(1) = If(last, CByte(1), CByte(0))
                packet(2) = CByte((n + 8) >> 8)
                packet(3) = CByte((n + 8) And &HFF)
                packet(4) = CByte((_spid >> 8) And &HFF)
                packet(5) = CByte(_spid And &HFF)
                packet(6) = CByte(_packetId And &HFF)
                Buffer.BlockCopy(payload, offset, packet, 8, n)
                _stream.Write(packet, 0, packet.Length)
                _packetId += 1
                offset += n
                If last Then Exit Do
            Loop
            _stream.Flush()
        End Sub

#End Region

#Region "Login"

        ''' <summary>PRELOGIN reply: version 11.0, encryption not supported (no TLS), no instance check, no MARS.</summary>
        Private Shared Function PreLoginReply() As Byte()
            Dim options = New List(Of KeyValuePair(Of Byte, Byte())) From {
                New KeyValuePair(Of Byte, Byte())(0, New Byte() {11, 0, &HC, &H38, 0, 0}),
                New KeyValuePair(Of Byte, Byte())(1, New Byte() {2}),
                New KeyValuePair(Of Byte, Byte())(2, New Byte() {0}),
                New KeyValuePair(Of Byte, Byte())(4, New Byte() {0})}
            Dim reply As New MemoryStream
            Dim dataOffset = options.Count * 5 + 1
            For Each o In options
                reply.WriteByte(o.Key)
                reply.WriteByte(CByte(dataOffset >> 8))
                reply.WriteByte(CByte(dataOffset And &HFF))
                reply.WriteByte(0)
                reply.WriteByte(CByte(o.Value.Length))
                dataOffset += o.Value.Length
            Next
            reply.WriteByte(&HFF)
            For Each o In options
                reply.Write(o.Value, 0, o.Value.Length)
            Next
            Return reply.ToArray()
        End Function

        ''' <summary>LOGIN7: any SQL login is accepted; the database named in it is opened (else master), and refused when it doesn't exist.</summary>
        Private Sub Login(message As Byte(), w As TdsWriter)
            Dim r As New TdsReader(message)
            Dim requested = BitConverter.ToInt32(message, 8)
            _negotiatedPacketSize = If(requested >= 512 AndAlso requested <= 32767, requested, 4096)
            Dim database = r.LoginField(68)
            If database = "" Then database = "master"
            Try
                _session.UseDatabase(database)
            Catch ex As Exception
                _negotiatedPacketSize = _packetSize
                w.Message(&HAA, 4060, 11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", database), "")
                w.Done(TdsWriter.TokenDone, TdsWriter.DoneError, 0, 0)
                Return
            End Try
            _loginDatabase = database
            w.EnvChange(1, CurrentDatabase(), "master")
            w.Message(&HAB, 5701, 0, String.Format("Changed database context to '{0}'.", CurrentDatabase()), "")
            ' The collation ENVCHANGE goes out with an empty value, where SQL Server sends the
            ' server's five-byte collation.
            w.EnvChangeBytes(7, TdsWireType.Collation, New Byte() {})
            w.EnvChange(2, "us_english", "")
            w.LoginAck()
            w.EnvChange(4, _negotiatedPacketSize.ToString(), _packetSize.ToString())
            w.Done(TdsWriter.TokenDone, 0, 0, 0)
        End Sub

        Private Function CurrentDatabase() As String
            Dim name = _session.CurrentDatabase
            Return If(String.IsNullOrEmpty(name), _loginDatabase, name)
        End Function

        ''' <summary>sp_reset_connection as the pool asks for it: roll back, then a clean session (SET options, temp tables) in the login's database.</summary>
        Private Sub ResetSession(keepTransaction As Boolean)
            If Not keepTransaction AndAlso _session.InTransaction Then
                Try
                    _session.RollbackTransaction()
                Catch ex As Exception
                End Try
            End If
            If Not _session.InTransaction Then _transactionId = 0
            If Not keepTransaction OrElse Not String.Equals(_session.CurrentDatabase, _loginDatabase, StringComparison.OrdinalIgnoreCase) Then
                Try
                    _session.UseDatabase(_loginDatabase)
                Catch ex As Exception
                End Try
            End If
        End Sub

#End Region

#Region "Requests"

        Private Sub SqlBatch(message As Byte(), w As TdsWriter)
            Dim r As New TdsReader(message)
            r.SkipAllHeaders()
            Dim sql = r.RestAsText()
            Execute(w, Function() _session.ExecuteBatch(sql, Nothing), sql, Nothing)
        End Sub

        Private Sub Rpc(message As Byte(), w As TdsWriter)
            For Each rpcCall In New TdsReader(message).ReadRpcCalls()
                If rpcCall.ProcName IsNot Nothing Then
                    Execute(w, Function() _session.ExecuteProcedure(rpcCall.ProcName, rpcCall.Parameters), Nothing, rpcCall)
                ElseIf rpcCall.ProcId = ProcIdExecuteSql Then
                    ' @stmt, @params (the declarations), then the values
                    Dim sql = If(rpcCall.Parameters.Count > 0, TdsConvert.ToText(rpcCall.Parameters(0).Value), "")
                    Dim values = rpcCall.Parameters.GetRange(Math.Min(2, rpcCall.Parameters.Count), Math.Max(0, rpcCall.Parameters.Count - 2))
                    Execute(w, Function() _session.ExecuteBatch(sql, values), sql, rpcCall)
                Else
                    ' Every RPC called by number other than sp_executesql is refused here with
                    ' error 50000. SQL Server also runs the other numbered system procedures, such
                    ' as sp_prepare, sp_execute and the cursor procedures.
                    w.Message(&HAA, 50000, 16, String.Format("The stand-in does not run system procedure {0}.", rpcCall.ProcId), "")
                    w.Done(TdsWriter.TokenDoneProc, TdsWriter.DoneMore Or TdsWriter.DoneError, 0, 0)
                End If
            Next
        End Sub

        ''' <summary>Transaction manager request: begin, commit, rollback (the DTC address answered empty).</summary>
        Private Sub TransactionRequest(message As Byte(), w As TdsWriter)
            Dim r As New TdsReader(message)
            r.SkipAllHeaders()
            Dim request = r.U16()
            Dim failure As String = Nothing
            Dim endType = 9
            Try
                Select Case request
                    Case 0 ' TM_GET_DTC_ADDRESS
                    Case 5 ' TM_BEGIN_XACT: isolation level, name
                        _session.BeginTransaction()
                    Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT: name (byte count, UCS-2), flags (bit 0: begin a new one)
                        r.Position += r.U8()
                        Dim flags = If(r.AtEnd, 0, CInt(r.U8()))
                        endType = If(request = 7, 9, 10)
                        If request = 7 Then
                            _session.CommitTransaction()
                        ElseIf _session.InTransaction Then
                            _session.RollbackTransaction()
                        End If
                        If (flags And 1) <> 0 Then
                            WriteStateChanges(w, CurrentDatabase(), endType)
                            _session.BeginTransaction()
                        End If
                    Case Else
                        failure = String.Format("The stand-in does not support transaction manager request {0}.", request)
                End Select
            Catch ex As Exception
                failure = ex.Message
            End Try
            WriteStateChanges(w, CurrentDatabase(), endType)
            If failure IsNot Nothing Then
                w.Message(&HAA, 50000, 16, failure, "")
                w.Done(TdsWriter.TokenDone, TdsWriter.DoneError, 0, 0)
            End If
        End Sub

        ''' <summary>
        ''' Runs a batch or procedure and writes its results. Engine exceptions become errors (the connection
        ''' stays usable); a changed database or transaction state is sent as ENVCHANGE for the client.
        ''' </summary>
        Private Sub Execute(w As TdsWriter, work As Func(Of IList(Of ResultItem)), sql As String, rpcCall As TdsRpcCall)
            Dim databaseBefore = CurrentDatabase()
            Dim items As IList(Of ResultItem)
            Try
                items = work()
            Catch ex As Exception
                items = New List(Of ResultItem) From {New ErrorResult With {.Message = ex.Message}}
            End Try
            ' a transaction ended by the batch: rolled back when its text says ROLLBACK, else committed
            Dim rolledBack = sql IsNot Nothing AndAlso sql.IndexOf("ROLLBACK", StringComparison.OrdinalIgnoreCase) >= 0
            ' The end type comes from the batch text, so a ROLLBACK anywhere in it, even inside a
            ' comment or a string literal, is reported as a rollback. SQL Server reports what
            ' actually happened to the transaction.
            WriteStateChanges(w, databaseBefore, If(rolledBack, 10, 9))
            Dim doneToken = If(rpcCall Is Nothing, TdsWriter.TokenDone, TdsWriter.TokenDoneInProc)
            Dim procName = If(rpcCall Is Nothing, "", If(rpcCall.ProcName, ""))
            Dim returnStatus = 0
            Dim outputs As New List(Of OutputParamResult)
            For Each item In If(items, New List(Of ResultItem))
                Dim start = w.Length
                Try
                    If TypeOf item Is ResultSet Then
                        w.ResultSet(CType(item, ResultSet), doneToken)
                    ElseIf TypeOf item Is RowCountResult Then
                        w.Done(doneToken, TdsWriter.DoneMore Or TdsWriter.DoneCount, &HC3, CType(item, RowCountResult).Count)
                    ElseIf TypeOf item Is InfoMessage Then
                        w.Message(&HAB, 0, 0, CType(item, InfoMessage).Message, procName)
                    ElseIf TypeOf item Is ErrorResult Then
                        Dim e = CType(item, ErrorResult)
                        ' Severities below 11 or above 19 go out as 16, whereas SQL Server sends
                        ' each error with its own severity.
                        w.Message(&HAA, e.Number, If(e.Severity < 11 OrElse e.Severity > 19, 16, CInt(e.Severity)), e.Message, procName)
                        w.Done(doneToken, TdsWriter.DoneMore Or TdsWriter.DoneError, 0, 0)
                    ElseIf TypeOf item Is ReturnStatusResult Then
                        returnStatus = CType(item, ReturnStatusResult).Status
                    ElseIf TypeOf item Is OutputParamResult Then
                        outputs.Add(CType(item, OutputParamResult))
                    End If
                Catch ex As Exception
                    w.Length = start
                    w.Message(&HAA, 50000, 16, ex.Message, procName)
                    w.Done(doneToken, TdsWriter.DoneMore Or TdsWriter.DoneError, 0, 0)
                End Try
            Next
            If rpcCall Is Nothing Then Return
            w.ReturnStatus(returnStatus)
            For Each output In outputs
                WriteOutput(w, rpcCall, output)
            Next
            w.Done(TdsWriter.TokenDoneProc, TdsWriter.DoneMore, 0, 0)
        End Sub

        ''' <summary>RETURNVALUE for an output parameter, under the client's own name and, where possible, its type.</summary>
        Private Shared Sub WriteOutput(w As TdsWriter, rpcCall As TdsRpcCall, output As OutputParamResult)
            Dim wanted = If(output.Name, "").TrimStart("@"c)
            For i = 0 To rpcCall.Parameters.Count - 1
                Dim p = rpcCall.Parameters(i)
                If Not p.IsOutput OrElse Not String.Equals(If(p.Name, "").TrimStart("@"c), wanted, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim wire = rpcCall.WireTypes(i)
                If Not wire.Writable Then
                    wire = TdsWireType.ForType(output.Type, -1, 38, 0)
                End If
                If (wire.TdsType = &H6A OrElse wire.TdsType = &H6C) AndAlso wire.Precision = 0 Then
                    wire.Precision = 38
                End If
                Dim start = w.Length
                Try
                    w.ReturnValue(i, p.Name, wire, output.Value)
                Catch ex As Exception
                    w.Length = start
                    w.ReturnValue(i, p.Name, wire, Nothing)
                End Try
                Return
            Next
        End Sub

        ''' <summary>ENVCHANGE for a changed database (1) and a begun (8) or ended (9 commit, 10 rollback) transaction.</summary>
        Private Sub WriteStateChanges(w As TdsWriter, databaseBefore As String, endType As Integer)
            Dim database = CurrentDatabase()
            If Not String.Equals(database, databaseBefore, StringComparison.Ordinal) Then
                w.EnvChange(1, database, databaseBefore)
            End If
            Dim inTransaction = _session.InTransaction
            If inTransaction AndAlso _transactionId = 0 Then
                _lastTransactionId += 1
                _transactionId = _lastTransactionId
                w.EnvChangeBytes(8, BitConverter.GetBytes(_transactionId), New Byte() {})
            ElseIf Not inTransaction AndAlso _transactionId <> 0 Then
                w.EnvChangeBytes(endType, New Byte() {}, BitConverter.GetBytes(_transactionId))
                _transactionId = 0
            End If
        End Sub

#End Region

    End Class

End Namespace
