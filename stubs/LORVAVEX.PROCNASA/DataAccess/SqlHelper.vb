' Stand-in for the maker's PROCNASA library: DataAccess.SqlHelper, which runs SQL text on SQL Server
' through System.Data.SqlClient.
'
' Ambient transaction: CHKConnections holds a connection and its open transaction (Nothing by
' default). GetCHKConnections(cs) returns it when it belongs to the same server and database as cs,
' otherwise opens a new one and stores it. While it is set, the (sql, cs) members whose cs names that
' same server and database run on it, inside its transaction. Its owner commits or rolls back
' through CHKConnections.Item2 and sets CHKConnections back to Nothing.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace DataAccess

    Public NotInheritable Class SqlHelper

        ''' <summary>The ambient connection and transaction, or Nothing.</summary>
        Public Shared CHKConnections As Tuple(Of SqlConnection, SqlTransaction)

        ''' <summary>A line that holds only GO (any case, blanks around it) ends a batch.</summary>
        Private Shared ReadOnly GoLine As New Regex("^[ \t]*GO[ \t]*\r?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)

#Region "Ambient connection"

        ''' <summary>
        ''' The ambient connection and transaction for cs: the stored pair when it is still open and
        ''' reaches the same server and database, else a new connection with a ReadCommitted
        ''' transaction, which is stored in CHKConnections.
        ''' </summary>
        Public Shared Function GetCHKConnections(ByVal ConnectionString As String) As Tuple(Of SqlConnection, SqlTransaction)
            Dim current As Tuple(Of SqlConnection, SqlTransaction) = AmbientFor(ConnectionString)
            If current IsNot Nothing Then Return current
            Dim connection As New SqlConnection(ConnectionString)
            connection.Open()
            CHKConnections = Tuple.Create(connection, connection.BeginTransaction(IsolationLevel.ReadCommitted))
            Return CHKConnections
        End Function

        ''' <summary>CHKConnections when it is live and reaches the server and database of cs, else Nothing.</summary>
        Private Shared Function AmbientFor(ByVal ConnectionString As String) As Tuple(Of SqlConnection, SqlTransaction)
            Dim current As Tuple(Of SqlConnection, SqlTransaction) = CHKConnections
            If current Is Nothing OrElse current.Item1 Is Nothing OrElse current.Item2 Is Nothing Then Return Nothing
            If current.Item2.Connection Is Nothing OrElse current.Item1.State <> ConnectionState.Open Then Return Nothing
            If String.IsNullOrEmpty(ConnectionString) Then Return Nothing
            Dim wanted As New SqlConnectionStringBuilder(ConnectionString)
            If String.Equals(wanted.DataSource, current.Item1.DataSource, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(wanted.InitialCatalog, current.Item1.Database, StringComparison.OrdinalIgnoreCase) Then
                Return current
            End If
            Return Nothing
        End Function

        ''' <summary>Runs the command on the ambient connection for cs, or on a connection of its own.</summary>
        Private Shared Function Run(Of T)(ByVal ConnectionString As String, ByVal Command As SqlCommand, ByVal Work As Func(Of SqlCommand, T)) As T
            Dim ambient As Tuple(Of SqlConnection, SqlTransaction) = AmbientFor(ConnectionString)
            If ambient IsNot Nothing Then
                Command.Connection = ambient.Item1
                Command.Transaction = ambient.Item2
                Return Work(Command)
            End If
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                Command.Connection = connection
                Return Work(Command)
            End Using
        End Function

        Private Shared Function NewCommand(ByVal Sql As String, ByVal Timeout As Integer?) As SqlCommand
            Dim command As New SqlCommand(Sql)
            If Timeout.HasValue Then command.CommandTimeout = Timeout.Value
            Return command
        End Function

        Private Shared Function FillTable(ByVal Command As SqlCommand) As DataTable
            Dim table As New DataTable
            Using adapter As New SqlDataAdapter(Command)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Private Shared Function Scalar(ByVal Command As SqlCommand) As Object
            Dim value As Object = Command.ExecuteScalar()
            If IsDBNull(value) Then Return Nothing
            Return value
        End Function

        ''' <summary>A DataTable from a prepared command (for the stand-in's own parameterised queries).</summary>
        Friend Shared Function FillTableFromCommand(ByVal Command As SqlCommand, ByVal ConnectionString As String) As DataTable
            Return Run(ConnectionString, Command, AddressOf FillTable)
        End Function

#End Region

#Region "ExecuteDatatable"

        ''' <summary>The first result set of the SQL; never Nothing (an empty table when no rows come back).</summary>
        Public Shared Function ExecuteDatatable(ByVal Sql As String, ByVal ConnectionString As String) As DataTable
            Using command As SqlCommand = NewCommand(Sql, Nothing)
                Return Run(ConnectionString, command, AddressOf FillTable)
            End Using
        End Function

        ''' <summary>As ExecuteDatatable(sql, cs), with a command timeout in seconds (0 = no limit).</summary>
        Public Shared Function ExecuteDatatable(ByVal Sql As String, ByVal ConnectionString As String, ByVal Timeout As Integer) As DataTable
            Using command As SqlCommand = NewCommand(Sql, Timeout)
                Return Run(ConnectionString, command, AddressOf FillTable)
            End Using
        End Function

#End Region

#Region "ExecuteScalar"

        ''' <summary>First column of the first row; Nothing for no row or a NULL.</summary>
        Public Shared Function ExecuteScalar(ByVal Sql As String, ByVal ConnectionString As String) As Object
            Using command As SqlCommand = NewCommand(Sql, Nothing)
                Return Run(ConnectionString, command, AddressOf Scalar)
            End Using
        End Function

        Public Shared Function ExecuteScalar(ByVal Sql As String, ByVal ConnectionString As String, ByVal Timeout As Integer) As Object
            Using command As SqlCommand = NewCommand(Sql, Timeout)
                Return Run(ConnectionString, command, AddressOf Scalar)
            End Using
        End Function

        ''' <summary>Runs on the caller's connection, inside the caller's transaction.</summary>
        Public Shared Function ExecuteScalar(ByVal Sql As String, ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction) As Object
            Using command As New SqlCommand(Sql, Connection, Transaction)
                Return Scalar(command)
            End Using
        End Function

        ''' <summary>Runs the caller's prepared command (text and parameters) on a connection for cs.</summary>
        Public Shared Function ExecuteScalar(ByVal Command As SqlCommand, ByVal ConnectionString As String) As Object
            Return Run(ConnectionString, Command, AddressOf Scalar)
        End Function

#End Region

#Region "ExecuteNonQuery"

        ''' <summary>
        ''' Runs the SQL, split into batches at lines that hold only GO, one after another on one
        ''' connection. Returns the rows affected by all batches together, or -1 when no statement
        ''' reported a count (as SqlCommand.ExecuteNonQuery does for one batch).
        ''' </summary>
        Public Shared Function ExecuteNonQuery(ByVal Sql As String, ByVal ConnectionString As String) As Integer
            Return NonQuery(Sql, ConnectionString, Nothing)
        End Function

        Public Shared Function ExecuteNonQuery(ByVal Sql As String, ByVal ConnectionString As String, ByVal Timeout As Integer) As Integer
            Return NonQuery(Sql, ConnectionString, Timeout)
        End Function

        ''' <summary>As ExecuteNonQuery(sql, cs), on the caller's connection and transaction.</summary>
        Public Shared Function ExecuteNonQuery(ByVal Sql As String, ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction, ByVal Timeout As Integer) As Integer
            Return RunBatches(Sql, Connection, Transaction, Timeout)
        End Function

        Private Shared Function NonQuery(ByVal Sql As String, ByVal ConnectionString As String, ByVal Timeout As Integer?) As Integer
            Dim ambient As Tuple(Of SqlConnection, SqlTransaction) = AmbientFor(ConnectionString)
            If ambient IsNot Nothing Then Return RunBatches(Sql, ambient.Item1, ambient.Item2, Timeout)
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                Return RunBatches(Sql, connection, Nothing, Timeout)
            End Using
        End Function

        Private Shared Function RunBatches(ByVal Sql As String, ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction, ByVal Timeout As Integer?) As Integer
            Dim batches As New List(Of String)
            For Each part As String In GoLine.Split(If(Sql, String.Empty))
                If Not String.IsNullOrWhiteSpace(part) Then batches.Add(part)
            Next
            If batches.Count = 0 Then batches.Add(Sql)
            Dim total As Integer = -1
            For Each batch As String In batches
                Using command As SqlCommand = NewCommand(batch, Timeout)
                    command.Connection = Connection
                    command.Transaction = Transaction
                    Dim count As Integer = command.ExecuteNonQuery()
                    If count >= 0 Then total = If(total < 0, count, total + count)
                End Using
            Next
            Return total
        End Function

#End Region

#Region "ExecuteReader"

        ''' <summary>A reader over the SQL's results; closing it closes the connection it opened.</summary>
        Public Shared Function ExecuteReader(ByVal Sql As String, ByVal ConnectionString As String) As SqlDataReader
            Dim command As New SqlCommand(Sql)
            Dim ambient As Tuple(Of SqlConnection, SqlTransaction) = AmbientFor(ConnectionString)
            If ambient IsNot Nothing Then
                command.Connection = ambient.Item1
                command.Transaction = ambient.Item2
                Return command.ExecuteReader()
            End If
            Dim connection As New SqlConnection(ConnectionString)
            Try
                connection.Open()
                command.Connection = connection
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                connection.Dispose()
                Throw
            End Try
        End Function

#End Region

#Region "Stored procedures and views"

        ''' <summary>
        ''' The first result set of a stored procedure, with the Hashtable's entries (name, value) as
        ''' its parameters. A name that starts with EXEC is sent as text: the entries are passed to
        ''' it as named arguments (@name = @name) unless the text already names arguments.
        ''' </summary>
        Public Shared Function GetTableFromStoredProcedure(ByVal ProcedureName As String, ByVal ParameterValues As Hashtable, ByVal ConnectionString As String) As DataTable
            Dim text As String = If(ProcedureName, String.Empty).Trim()
            Dim isExec As Boolean = Regex.IsMatch(text, "^EXEC(UTE)?\s", RegexOptions.IgnoreCase)
            Using command As New SqlCommand()
                Dim arguments As New List(Of String)
                If ParameterValues IsNot Nothing Then
                    For Each entry As DictionaryEntry In ParameterValues
                        Dim name As String = entry.Key.ToString()
                        If Not name.StartsWith("@") Then name = "@" & name
                        command.Parameters.AddWithValue(name, If(entry.Value, DBNull.Value))
                        arguments.Add(String.Format("{0} = {0}", name))
                    Next
                End If
                If isExec Then
                    command.CommandType = CommandType.Text
                    If arguments.Count > 0 AndAlso Not text.Contains("@") Then
                        text &= " " & String.Join(", ", arguments)
                    End If
                Else
                    command.CommandType = CommandType.StoredProcedure
                End If
                command.CommandText = text
                Return Run(ConnectionString, command, AddressOf FillTable)
            End Using
        End Function

        ''' <summary>Drops the view from the System database when it exists.</summary>
        Public Shared Sub DropView(ByVal ViewName As String)
            DropObject(ViewName, "V", "VIEW")
        End Sub

        ''' <summary>Creates the view in the System database from the SELECT.</summary>
        Public Shared Sub CreateView(ByVal ViewName As String, ByVal SelectSql As String)
            Using command As New SqlCommand(String.Format("CREATE VIEW {0} AS{1}{2}", QuoteName(ViewName), vbCrLf, SelectSql))
                Run(SystemDatabase(), command, Function(c) c.ExecuteNonQuery())
            End Using
        End Sub

        ''' <summary>Drops the stored procedure from the System database when it exists.</summary>
        Public Shared Sub DropProcedure(ByVal ProcedureName As String)
            DropObject(ProcedureName, "P", "PROCEDURE")
        End Sub

        Private Shared Sub DropObject(ByVal Name As String, ByVal ObjectType As String, ByVal Keyword As String)
            Using command As New SqlCommand(String.Format("IF OBJECT_ID(@name, @type) IS NOT NULL DROP {0} {1}", Keyword, QuoteName(Name)))
                command.Parameters.AddWithValue("@name", Name)
                command.Parameters.AddWithValue("@type", ObjectType)
                Run(SystemDatabase(), command, Function(c) c.ExecuteNonQuery())
            End Using
        End Sub

        Private Shared Function QuoteName(ByVal Name As String) As String
            Return "[" & Name.Replace("]", "]]") & "]"
        End Function

        Private Shared Function SystemDatabase() As String
            If [GLOBAL].CONFIG Is Nothing Then Throw New InvalidOperationException("[GLOBAL].CONFIG no está establecido.")
            Return [GLOBAL].CONFIG.SystemConnectionString
        End Function

#End Region

#Region "Connections"

        ''' <summary>A SQL Server connection string with SQL authentication.</summary>
        Public Shared Function BuildSQLConnectionString(ByVal Server As String, ByVal User As String, ByVal Password As String, ByVal Database As String) As String
            Dim builder As New SqlConnectionStringBuilder()
            builder.DataSource = If(Server, String.Empty)
            builder.InitialCatalog = If(Database, String.Empty)
            builder.UserID = If(User, String.Empty)
            builder.Password = If(Password, String.Empty)
            Return builder.ConnectionString
        End Function

        ''' <summary>True when a connection with this connection string opens.</summary>
        Public Shared Function VerifyDatabaseConnection(ByVal ConnectionString As String) As Boolean
            If String.IsNullOrEmpty(ConnectionString) Then Return False
            Try
                Using connection As New SqlConnection(ConnectionString)
                    connection.Open()
                    Return True
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

#End Region

    End Class

End Namespace
