' Stand-in for Microsoft SQL Server: one client session of the T-SQL engine (current database as a
' SQLite connection, transaction, SET options, temporary tables), running SQL on SQLite and turning
' its rows and errors into result sets and SQL Server errors.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerStandIn

    Friend Class Variable
        Public Type As TypeSpec
        Public Value As Object = DBNull.Value
    End Class

    Friend Class CursorState
        Public Query As List(Of Token)
        Public Rows As List(Of Object())
        Public Pos As Integer
    End Class

    ''' <summary>Variables, table variables and cursors of a batch or a procedure call.</summary>
    Friend Class Scope
        Public Vars As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
        Public TableVars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Cursors As New Dictionary(Of String, CursorState)(StringComparer.OrdinalIgnoreCase)
        Public ScopeIdentity As Object = DBNull.Value
        Public ReturnValue As Integer
        Public ReturnObject As Object = DBNull.Value
        Public IsFunction As Boolean
        Public Nest As Integer
    End Class

    Friend Class RawResult
        Public Names As New List(Of String)
        Public Decl As New List(Of String)
        Public Rows As New List(Of Object())
    End Class

    Partial Friend Class EngineSession
        Implements ISqlSession

        Friend ReadOnly Engine As SqlEngine
        Friend Conn As SqliteConnection
        Private dbName As String
        Private ReadOnly attached As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend DateFormat As String
        Friend NoCount As Boolean
        Friend FmtOnly As Boolean
        Friend NoBrowseTable As Boolean
        Friend XactAbort As Boolean
        Friend TranDepth As Integer
        Friend RowCount As Integer
        Friend LastIdentity As Object = DBNull.Value
        Friend LastError As Integer
        Friend FetchStatus As Integer = -1
        Friend Scope As New Scope
        Friend Output As New List(Of ResultItem)
        Friend CurrentError As TsqlError
        Friend ReadOnly Spid As Integer
        Private Shared spidSeq As Integer = 50
        Private tempSeq As Integer
        ''' <summary>Temporary tables of table-valued function calls, dropped when the batch ends.</summary>
        Friend ReadOnly BatchTemps As New List(Of String)

        Public Sub New(engine As SqlEngine)
            Me.Engine = engine
            DateFormat = engine.DefaultDateFormat
            Spid = Threading.Interlocked.Increment(spidSeq)
        End Sub

        Public ReadOnly Property CurrentDatabase As String Implements ISqlSession.CurrentDatabase
            Get
                Return dbName
            End Get
        End Property

        Public ReadOnly Property InTransaction As Boolean Implements ISqlSession.InTransaction
            Get
                Return TranDepth > 0
            End Get
        End Property

        Friend Function NextTempName(prefix As String) As String
            tempSeq += 1
            Return prefix & tempSeq
        End Function

        Friend Shared Function SideTablesSql(schema As String) As String
            Return "CREATE TABLE IF NOT EXISTS " & schema & ".__tsql_objects (id INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT COLLATE NOCASE, type TEXT, parent TEXT COLLATE NOCASE, definition TEXT, idcol TEXT COLLATE NOCASE, idtype TEXT, created TEXT, modified TEXT);" &
                   "CREATE TABLE IF NOT EXISTS " & schema & ".__tsql_info (key TEXT PRIMARY KEY, value TEXT);"
        End Function

        ' ---------------------------------------------------------------- databases

        Public Sub UseDatabase(name As String) Implements ISqlSession.UseDatabase
            EngineFunctions.Current = Me
            If String.IsNullOrEmpty(name) Then name = "master"
            If Engine.DatabasePath(name) Is Nothing AndAlso name.Equals("master", StringComparison.OrdinalIgnoreCase) Then Engine.CreateDatabase(name)
            ' A login (or the pool's reset of a connection) starts from the server's defaults.
            NoCount = False : FmtOnly = False : NoBrowseTable = False : XactAbort = False : DateFormat = Engine.DefaultDateFormat
            LastIdentity = DBNull.Value : RowCount = 0 : LastError = 0
            If TranDepth = 0 Then
                Open(name)
            ElseIf Not name.Equals(dbName, StringComparison.OrdinalIgnoreCase) Then
                ' SQL Server allows USE inside an open transaction. Here it is refused whenever
                ' the name differs from the current database, using number 3902, which SQL Server
                ' keeps for COMMIT without BEGIN TRANSACTION.
                Throw New TsqlError(3902, "USE is not allowed while a transaction is open in the stand-in.")
            End If
        End Sub

        Friend Sub Open(name As String)
            Dim p = Engine.DatabasePath(name)
            If p Is Nothing Then Throw New TsqlError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
            If TranDepth > 0 Then Throw New TsqlError(3902, "USE is not allowed while a transaction is open in the stand-in.")
            If Conn IsNot Nothing Then Conn.Dispose()
            attached.Clear()
            CatalogStamps.Clear()
            Conn = New SqliteConnection("Data Source=" & p & ";Version=3")
            Conn.Open()
            seenDrops = Engine.DropCount
            dbName = Path.GetFileNameWithoutExtension(p)
            Exec("PRAGMA busy_timeout = 30000; " & SideTablesSql("main") & SideTablesSql("temp"))
        End Sub

        Private seenDrops As Integer

        Friend Sub EnsureOpen()
            If Conn Is Nothing Then UseDatabase("master")
            If seenDrops <> Engine.DropCount AndAlso TranDepth = 0 Then
                seenDrops = Engine.DropCount
                Dim target = If(Engine.DatabasePath(dbName) Is Nothing, "master", dbName)
                If Engine.DatabasePath(target) Is Nothing Then Engine.CreateDatabase(target)
                Open(target)
            End If
        End Sub

        ''' <summary>The SQLite schema holding database db: main for the current one, else an ATTACHed als.</summary>
        Friend Function SchemaFor(db As String) As String
            ' Names qualified with tempdb resolve to the current database's main schema. In SQL
            ' Server, tempdb is a separate database.
            If String.IsNullOrEmpty(db) OrElse db.Equals(dbName, StringComparison.OrdinalIgnoreCase) OrElse db.Equals("tempdb", StringComparison.OrdinalIgnoreCase) Then Return "main"
            If attached.ContainsKey(db) Then Return attached(db)
            Dim p = Engine.DatabasePath(db)
            If p Is Nothing Then Throw New TsqlError(911, "Database '" & db & "' does not exist. Make sure that the name is entered correctly.")
            Dim als = "db_" & Regex.Replace(db.ToLowerInvariant(), "\W", "_")
            Try
                Exec("ATTACH DATABASE @p AS " & als, New Dictionary(Of String, Object) From {{"@p", p}})
            Catch ex As TsqlError
                Throw New TsqlError(50000, "The stand-in opens database '" & db & "' only outside a transaction: " & ex.Message)
            End Try
            Exec(SideTablesSql(als))
            attached(db) = als
            Return als
        End Function

        Friend Sub DetachAll()
            For Each a In attached.Values.ToList()
                Try
                    Exec("DETACH DATABASE " & a)
                Catch ex As TsqlError
                End Try
            Next
            attached.Clear()
        End Sub

        ' ---------------------------------------------------------------- running SQL

        Private Function NewCmd(sql As String, params As Dictionary(Of String, Object)) As SqliteCommand
            Dim cmd = Conn.CreateCommand()
            cmd.CommandText = sql
            If params IsNot Nothing Then
                For Each kv In params
                    cmd.Parameters.Add(New SqliteParameter(kv.Key, If(kv.Value, DBNull.Value)))
                Next
            End If
            Return cmd
        End Function

        Private Sub CheckPending()
            Dim e = EngineFunctions.PendingError
            If e IsNot Nothing Then
                EngineFunctions.PendingError = Nothing
                Throw e
            End If
        End Sub

        Friend Function Exec(sql As String, Optional params As Dictionary(Of String, Object) = Nothing) As Integer
            EngineFunctions.PendingError = Nothing
            Try
                Using cmd = NewCmd(sql, params)
                    Dim n = cmd.ExecuteNonQuery()
                    CheckPending()
                    Return n
                End Using
            Catch ex As SqliteException
                Throw MapError(ex, sql)
            End Try
        End Function

        Friend Function RunQuery(sql As String, Optional params As Dictionary(Of String, Object) = Nothing) As RawResult
            EngineFunctions.PendingError = Nothing
            Dim res As New RawResult
            Try
                Using cmd = NewCmd(sql, params)
                    Using r = cmd.ExecuteReader()
                        For i = 0 To r.FieldCount - 1
                            res.Names.Add(r.GetName(i))
                            res.Decl.Add(r.GetDataTypeName(i))
                        Next
                        While r.Read()
                            Dim row(r.FieldCount - 1) As Object
                            For i = 0 To r.FieldCount - 1
                                row(i) = r.GetValue(i)
                            Next
                            res.Rows.Add(row)
                        End While
                    End Using
                End Using
                CheckPending()
            Catch ex As SqliteException
                Throw MapError(ex, sql)
            End Try
            Return res
        End Function

        Friend Function Scalar(sql As String, Optional params As Dictionary(Of String, Object) = Nothing) As Object
            Dim r = RunQuery(sql, params)
            If r.Rows.Count = 0 OrElse r.Rows(0).Length = 0 Then Return DBNull.Value
            Dim v = r.Rows(0)(0)
            If TypeOf v Is Integer Then Return CLng(v)
            Return If(v, DBNull.Value)
        End Function

        ''' <summary>Runs a changing statement atomically, as SQL Server does (a failure undoes the whole statement).</summary>
        Friend Function Atomic(Of T)(f As Func(Of T)) As T
            Exec("SAVEPOINT tsql_stmt")
            Try
                Dim r = f()
                Exec("RELEASE tsql_stmt")
                Return r
            Catch
                Try
                    Exec("ROLLBACK TO tsql_stmt") : Exec("RELEASE tsql_stmt")
                Catch ex2 As TsqlError
                End Try
                Throw
            End Try
        End Function

        Private Shared ReadOnly Debug As Boolean = Environment.GetEnvironmentVariable("STANDIN_DEBUG") = "1"

        Friend Function MapError(ex As SqliteException, sql As String) As TsqlError
            If EngineFunctions.PendingError IsNot Nothing Then
                Dim e = EngineFunctions.PendingError
                EngineFunctions.PendingError = Nothing
                Return e
            End If
            Dim msg = ex.Message.Replace(vbCr, "").Split({vbLf(0)}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
            If Debug Then Console.Error.WriteLine("SQLite: " & msg & " in: " & sql)
            Dim m As Match
            m = Regex.Match(msg, "^no such table: (?:\w+\.)?(.+)$")
            If m.Success Then Return New TsqlError(208, "Invalid object name '" & m.Groups(1).Value & "'.")
            m = Regex.Match(msg, "^no such column: (.+)$")
            If m.Success Then
                Dim c = m.Groups(1).Value
                If c.Contains(".") Then Return New TsqlError(4104, "The multi-part identifier """ & c & """ could not be bound.")
                Return New TsqlError(207, "Invalid column name '" & c & "'.")
            End If
            m = Regex.Match(msg, "^table \S+ has no column named (.+)$")
            If m.Success Then Return New TsqlError(207, "Invalid column name '" & m.Groups(1).Value & "'.")
            m = Regex.Match(msg, "^(\d+) values for (\d+) columns")
            If m.Success Then Return New TsqlError(If(CInt(m.Groups(1).Value) < CInt(m.Groups(2).Value), 213, 110), "Column name or number of supplied values does not match table definition.")
            m = Regex.Match(msg, "^(?:UNIQUE|PRIMARY KEY) constraint failed: (\w+)\.")
            ' UNIQUE and PRIMARY KEY failures are both reported as a PRIMARY KEY violation. The
            ' constraint name is built as PK_ plus the table, and the schema is always dbo. SQL
            ' Server gives the actual constraint name and type, and the duplicate key value.
            If m.Success Then Return New TsqlError(2627, "Violation of PRIMARY KEY constraint 'PK_" & m.Groups(1).Value & "'. Cannot insert duplicate key in object 'dbo." & m.Groups(1).Value & "'.", 14)
            m = Regex.Match(msg, "^NOT NULL constraint failed: (\w+)\.(\w+)")
            If m.Success Then Return New TsqlError(515, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table '" & dbName & ".dbo." & m.Groups(1).Value & "'; column does not allow nulls. INSERT fails.")
            m = Regex.Match(msg, "^(?:table|view|index) ""?(.+?)""? already exists")
            If m.Success Then Return New TsqlError(2714, "There is already an object named '" & m.Groups(1).Value & "' in the database.")
            m = Regex.Match(msg, "^no such function: (.+)$")
            If m.Success Then Return New TsqlError(195, "'" & m.Groups(1).Value & "' is not a recognized built-in function name.", 15)
            m = Regex.Match(msg, "^near ""(.*)"": syntax error")
            If m.Success Then Return New TsqlError(102, "Incorrect syntax near '" & m.Groups(1).Value & "'.", 15)
            ' SQL Server's message for 547 also names the constraint, database, table and column.
            ' This one names none of them.
            If msg.StartsWith("FOREIGN KEY") Then Return New TsqlError(547, "The statement conflicted with a FOREIGN KEY constraint.")
            ' A busy or locked SQLite file becomes 1222 after the 30-second busy_timeout set in
            ' Open. SQL Server raises 1222 only when LOCK_TIMEOUT has been set, because by default
            ' it waits without limit.
            If msg.Contains("database is locked") OrElse msg.Contains("busy") Then Return New TsqlError(1222, "Lock request time out period exceeded.")
            If msg.Contains("ambiguous column name") Then Return New TsqlError(209, "Ambiguous column name '" & msg.Substring(msg.IndexOf(":"c) + 1).Trim() & "'.")
            Return New TsqlError(50000, msg)
        End Function

        ''' <summary>A result set from SQLite's rows: types from the declared column types, the translator's hints, or the values.</summary>
        Friend Function BuildResult(raw As RawResult, hints As Dictionary(Of String, TypeSpec)) As ResultSet
            Dim rs As New ResultSet
            For Each r In raw.Rows
                rs.Rows.Add(New Object(raw.Names.Count - 1) {})
            Next
            For i = 0 To raw.Names.Count - 1
                Dim name = raw.Names(i)
                Dim decl = raw.Decl(i)
                Dim t As TypeSpec = Nothing
                If decl IsNot Nothing AndAlso decl.StartsWith("T_") Then t = TypeSpec.Parse(decl)
                If t Is Nothing AndAlso String.Equals(decl, "INTEGER", StringComparison.OrdinalIgnoreCase) Then t = If(hints IsNot Nothing AndAlso hints.ContainsKey(name), hints(name), New TypeSpec("int"))
                If t Is Nothing AndAlso hints IsNot Nothing AndAlso hints.ContainsKey(name) Then t = hints(name)
                Dim col = i
                Dim values = raw.Rows.Select(Function(r) r(col))
                If t Is Nothing Then t = InferType(values)
                Dim ok = True
                Try
                    For k = 0 To raw.Rows.Count - 1
                        rs.Rows(k)(i) = ToWire(raw.Rows(k)(i), t)
                    Next
                Catch ex As TsqlError
                    ok = False
                End Try
                If Not ok Then
                    t = InferType(values)
                    For k = 0 To raw.Rows.Count - 1
                        rs.Rows(k)(i) = ToWire(raw.Rows(k)(i), t)
                    Next
                End If
                If Regex.IsMatch(name, "^__c\d+$") Then name = ""
                rs.Columns.Add(t.ToColumn(name))
            Next
            Return rs
        End Function

        ' ---------------------------------------------------------------- ISqlSession

        Public Function ExecuteBatch(sql As String, parameters As IList(Of ParamValue)) As IList(Of ResultItem) Implements ISqlSession.ExecuteBatch
            Output = New List(Of ResultItem)
            EngineFunctions.Current = Me
            Dim batchScope As New Scope
            Dim saved = Scope
            Scope = batchScope
            Try
                EnsureOpen()
                If parameters IsNot Nothing Then
                    For Each p In parameters
                        If String.IsNullOrEmpty(p.Name) Then Continue For
                        Dim nm = If(p.Name.StartsWith("@"), p.Name, "@" & p.Name)
                        Scope.Vars(nm) = New Variable With {.Type = TypeSpec.FromWire(p.Type), .Value = FromNet(p.Value)}
                    Next
                End If
                RunList(BatchParser.Parse(sql))
            Catch ex As TsqlError
                AddError(ex)
            Catch ex As Exception When Not TypeOf ex Is OutOfMemoryException
                If Debug Then Console.Error.WriteLine(ex.ToString())
                AddError(New TsqlError(50000, ex.Message))
            Finally
                EndScope(batchScope)
                Scope = saved
                DropBatchTemps()
            End Try
            If parameters IsNot Nothing Then
                For Each p In parameters.Where(Function(x) x.IsOutput AndAlso Not String.IsNullOrEmpty(x.Name))
                    Dim nm = If(p.Name.StartsWith("@"), p.Name, "@" & p.Name)
                    If batchScope.Vars.ContainsKey(nm) Then
                        Output.Add(New OutputParamResult With {.Name = nm, .Type = p.Type, .Value = ToWire(batchScope.Vars(nm).Value, TypeSpec.FromWire(p.Type))})
                    End If
                Next
            End If
            Return Output
        End Function

        Public Function ExecuteProcedure(name As String, parameters As IList(Of ParamValue)) As IList(Of ResultItem) Implements ISqlSession.ExecuteProcedure
            Output = New List(Of ResultItem)
            EngineFunctions.Current = Me
            Try
                EnsureOpen()
                Dim args As New List(Of ArgVal)
                For Each p In If(parameters, New List(Of ParamValue))
                    args.Add(New ArgVal With {.Name = If(String.IsNullOrEmpty(p.Name), Nothing, If(p.Name.StartsWith("@"), p.Name, "@" & p.Name)), .Value = FromNet(p.Value), .IsOutput = p.IsOutput, .WireType = p.Type})
                Next
                Dim status = CallProcedure(name, args)
                Output.Add(New ReturnStatusResult With {.Status = status})
                For Each a In args.Where(Function(x) x.IsOutput AndAlso x.Name IsNot Nothing)
                    Output.Add(New OutputParamResult With {.Name = a.Name, .Type = a.WireType, .Value = ToWire(a.Value, TypeSpec.FromWire(a.WireType))})
                Next
            Catch ex As TsqlError
                AddError(ex)
            Catch ex As Exception When Not TypeOf ex Is OutOfMemoryException
                AddError(New TsqlError(50000, ex.Message))
            Finally
                DropBatchTemps()
            End Try
            Return Output
        End Function

        Private Sub DropBatchTemps()
            For Each t In BatchTemps
                Try
                    Exec("DROP TABLE IF EXISTS temp." & Q(t))
                Catch ex As TsqlError
                End Try
            Next
            BatchTemps.Clear()
        End Sub

        Friend Sub AddError(ex As TsqlError)
            LastError = ex.Number
            If XactAbort AndAlso TranDepth > 0 Then
                Try
                    RollbackTransaction()
                Catch ex2 As TsqlError
                End Try
            End If
            Output.Add(New ErrorResult With {.Number = ex.Number, .Severity = ex.Severity, .Message = ex.Message})
        End Sub

        Public Sub BeginTransaction() Implements ISqlSession.BeginTransaction
            EngineFunctions.Current = Me
            EnsureOpen()
            ' BEGIN IMMEDIATE takes SQLite's write lock on the whole database file at once. SQL
            ' Server instead takes row, page or table locks as statements touch data.
            If TranDepth = 0 Then Exec("BEGIN IMMEDIATE")
            TranDepth += 1
        End Sub

        Public Sub CommitTransaction() Implements ISqlSession.CommitTransaction
            If TranDepth = 0 Then Throw New TsqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            TranDepth -= 1
            If TranDepth = 0 Then Exec("COMMIT")
        End Sub

        Public Sub RollbackTransaction() Implements ISqlSession.RollbackTransaction
            If TranDepth = 0 Then Throw New TsqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            TranDepth = 0
            Exec("ROLLBACK")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Conn Is Nothing Then Return
            Try
                If TranDepth > 0 Then Exec("ROLLBACK")
            Catch ex As TsqlError
            End Try
            TranDepth = 0
            Conn.Dispose()
            Conn = Nothing
        End Sub
    End Class

End Namespace
