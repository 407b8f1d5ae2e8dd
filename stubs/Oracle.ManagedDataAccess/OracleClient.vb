' Stand-in for Oracle's managed client (Oracle.ManagedDataAccess.Client), which no registry serves.
' It holds the members the library calls: OracleConnection (New, New(connectionString), Open, Close)
' and OracleDataAdapter (New(sql, connection), Fill(DataSet, table)). The connection string's
' Data Source (or the SERVICE_NAME of its connect descriptor) names a SQLite file (read through
' Mono.Data.Sqlite) that plays the Oracle database;
' the user named by "User Id" is its schema, so "select * from USER.TABLE" reads TABLE of that file.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Oracle.ManagedDataAccess.Client

    Public Class OracleConnection
        Implements IDisposable

        Public Property ConnectionString As String = String.Empty
        Friend Connection As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Connection Is Nothing, ConnectionState.Closed, Connection.State)
            End Get
        End Property

        ''' <summary>
        ''' Opens the SQLite file the Data Source names: the Data Source itself, or, for a connect
        ''' descriptor "(DESCRIPTION=...(CONNECT_DATA=(SERVICE_NAME=x)))", its service name. A missing
        ''' file is refused, as an unknown service is.
        ''' </summary>
        Public Sub Open()
            Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each part As String In ConnectionString.Split(";"c)
                Dim eq As Integer = part.IndexOf("="c)
                If eq > 0 Then settings(part.Substring(0, eq).Trim()) = part.Substring(eq + 1).Trim()
            Next
            Dim file As String = String.Empty
            settings.TryGetValue("Data Source", file)
            Dim service = Regex.Match(If(file, String.Empty), "SERVICE_NAME\s*=\s*([^)]*)\)", RegexOptions.IgnoreCase)
            If service.Success Then file = service.Groups(1).Value.Trim()
            If Not IO.File.Exists(file) Then Throw New InvalidOperationException("ORA-12514: the service named by Data Source is not known: " & file)
            Connection = New SqliteConnection("Data Source=" & file)
            Connection.Open()
            Dim user As String = Nothing
            If settings.TryGetValue("User Id", user) Then
                Using cmd As SqliteCommand = Connection.CreateCommand()
                    cmd.CommandText = "ATTACH DATABASE @file AS """ & user.Replace("""", """""") & """"
                    cmd.Parameters.AddWithValue("@file", file)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Sub

        Public Sub Close()
            If Connection IsNot Nothing Then Connection.Close()
            Connection = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OracleDataAdapter
        Private ReadOnly sql As String
        Private ReadOnly connection As OracleConnection

        Public Sub New(selectCommandText As String, selectConnection As OracleConnection)
            sql = selectCommandText
            connection = selectConnection
        End Sub

        ''' <summary>Runs the query on the open connection and adds its rows to table srcTable of the DataSet.</summary>
        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            If connection Is Nothing OrElse connection.Connection Is Nothing Then Throw New InvalidOperationException("ORA-03114: not connected to ORACLE")
            Using adapter As New SqliteDataAdapter(sql, connection.Connection)
                Return adapter.Fill(dataSet, srcTable)
            End Using
        End Function
    End Class

End Namespace
