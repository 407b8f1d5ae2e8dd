Imports System.Data.OleDb
Imports System.IO

Namespace Common.DataLayer.DataAccess
''' <summary>
''' Helpers for dBASE files read through the Jet OLE DB provider. Every public method rethrows a
''' failure as a plain Exception whose message is the method name followed by the original message,
''' so the original exception type and stack trace are not kept.
''' </summary>
Public Class DBF
    ''' <summary>
    ''' Test the connection to the Database
    ''' </summary>
    ''' <param name="MdbFile">Source location of the MdbFile, this can be Network or local drive</param>
    ''' <returns>True if there are no errors, otherwise throws an error.</returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function TestConnection(MdbFile As String) As Boolean
        Try
            ' The file path goes through DBFConnectionString, so callers pass a path here, not a
            ' connection string.
            Using DBFConnection As New OleDbConnection(DBFConnectionString(MdbFile))
                With DBFConnection
                    .Open()
                    .Close()
                End With
                Return True
            End Using
        Catch ex As Exception
            Dim msg As String = $"Error in TestConnection -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>Get the ConnectionString for the given DBF file.</summary>
    ''' <param name="DBFFullFileName">String holding the Path of the DBF file..</param>
    ''' <returns>Connection string.</returns>
    ''' <remarks>Returns the Database ConnectionString used to connect to the database.</remarks>
    Public Shared Function DBFConnectionString(DBFFullFileName As String) As String
        Try
            Return $"Provider=Microsoft.Jet.OLEDB.4.0; Data Source={DBFFullFileName}; Extended Properties=dBASE III"
        Catch ex As Exception
            Dim msg As String = $"Error in DBFConnectionString -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Creates a datatable that contains the contents of an Access Table.
    ''' </summary>
    ''' <param name="ConnectionString">Database Connection String</param>
    ''' <param name="Query">Table Query.</param>
    ''' <param name="ProgressMaximum">Returns the maximum number of items in the table.</param>
    ''' <param name="ProgressValue">Reference to the current progress value.</param>
    ''' <returns></returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function ExecuteDataTable(ConnectionString As String, Query As String, ByRef ProgressMaximum As Integer, ByRef ProgressValue As Integer) As DataTable
        Dim resultTable As DataTable = Nothing
        Try
            ' Although the parameter is named ConnectionString, it is treated as a file path and
            ' turned into a connection string here. The ExecuteScalar overload that takes a string
            ' does not do this.
            Using Connection As New OleDbConnection(DBFConnectionString(ConnectionString))
                With Connection
                    .Open()
                    resultTable = ExecuteDataTable(Connection, Query, ProgressMaximum, ProgressValue)
                    .Close()
                End With
            End Using
        Catch ex As Exception
            Dim msg As String = $"Error in ExecuteDataTable -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return resultTable
    End Function
    ''' <summary>
    ''' Creates a datatable that contains the contents of an Access Table.
    ''' </summary>
    ''' <param name="Connection">Database connection.</param>
    ''' <param name="Query">Access Table Query</param>
    ''' <param name="ProgressMaximum">Returns the maximum number of items in the table.</param>
    ''' <param name="ProgressValue">Reference to the current progress value.</param>
    ''' <returns></returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function ExecuteDataTable(Connection As OleDbConnection, Query As String, ByRef ProgressMaximum As Integer, ByRef ProgressValue As Integer) As DataTable
        Dim result As DataTable = Nothing
        Dim datareader As OleDbDataReader = Nothing
        Dim schematable As DataTable
        Dim datatable As DataTable
        Dim dataRow As DataRow
        Try

            ' The count query reuses everything from " FROM" onward, up to a final ORDER BY. The search runs on an
            ' upper-cased copy, so "from" in any letter case matches. For example, "SELECT * FROM
            ' T WHERE A=1" finds " FROM" at position 9 and yields "SELECT COUNT(*) FROM T WHERE
            ' A=1". Without " FROM" the position is 0, which Mid rejects, so the call fails before
            ' any rows are read.
            Dim q As String = "SELECT COUNT(*)" & Mid(Query.Trim, InStr(Query.Trim.ToUpper, " FROM", CompareMethod.Binary))
            If InStrRev(q.ToUpper, " ORDER BY", -1, CompareMethod.Binary) > 0 Then q = Left(q, InStrRev(q.ToUpper, " ORDER BY", -1, CompareMethod.Binary) - 1)
            ' ProgressMaximum is filled before the reader opens, so a caller watching it sees the
            ' total before any progress is counted.
            ProgressMaximum = ExecuteScalar(Connection, q)
            ProgressValue = 0
            Using Command As New OleDbCommand(Query, Connection)
                datareader = Command.ExecuteReader()
                schematable = datareader.GetSchemaTable
                If Not schematable Is Nothing AndAlso schematable.Rows.Count > 0 Then
                    datatable = New DataTable()
                    For Each datarowHelper As DataRow In schematable.Rows
                        ' Columns are built from the reader's schema in ordinal order, so the
                        ' array filled by GetValues lines up with them. DataType holds a type's
                        ' full name, which Type.GetType resolves for the system types the provider
                        ' reports.
                        datatable.Columns.Add(datarowHelper("ColumnName").ToString(), Type.GetType(datarowHelper("DataType").ToString()))
                    Next
                Else
                    Throw New Exception("Unable to retrieve Table Structure")
                End If
                ' An empty result still returns a table with all the columns and no rows.
                If datareader.HasRows Then
                    While datareader.Read()
                        dataRow = datatable.NewRow()
                        Dim collection(datatable.Columns.Count - 1) As Object
                        datareader.GetValues(collection)
                        dataRow.ItemArray = collection
                        datatable.Rows.Add(dataRow)
                        ' The cap keeps ProgressValue at or below the counted total, even if more
                        ' rows arrive than were counted.
                        If ProgressValue < ProgressMaximum Then ProgressValue = ProgressValue + 1
                    End While
                End If
                datareader.Close()
            End Using
            result = datatable
        Catch ex As Exception
            If datareader IsNot Nothing AndAlso Not datareader.IsClosed Then datareader.Close()
            Dim msg As String = $"Error in ExecuteDataTable -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Given an Access Strucutured Query. This function Returns the total number of items which results from the given query.
    ''' </summary>
    ''' <param name="ConnectionString">Database Connection String</param>
    ''' <param name="Query">Access Table Query.</param>
    ''' <returns>Integer number greater than or equal to Zero. Returns zero the given query returns no query.</returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function ExecuteScalar(ConnectionString As String, Query As String) As Integer
        Dim intResult As Integer = 0
        Try
            ' The string is used as a complete connection string and is not passed through
            ' DBFConnectionString.
            Using Connection As New OleDbConnection(ConnectionString)
                With Connection
                    .Open()
                    intResult = ExecuteScalar(Connection, Query)
                End With
            End Using
        Catch ex As Exception
            Dim msg As String = $"Error in ExecuteScalar -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Given an Access Strucutured Query. This function Returns the total number of items which results from the given query.
    ''' </summary>
    ''' <param name="Connection">Database Connection Object. Note that this connection object must be open.</param>
    ''' <param name="Query">Access Table Query.</param>
    ''' <returns>Integer number greater than or equal to Zero. Returns zero the given query returns no query.</returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function ExecuteScalar(Connection As OleDbConnection, Query As String) As Integer
        Dim intResult As Integer = 0
        Try
            Using Command As New OleDbCommand(Query, Connection)
                ' CInt turns Nothing from an empty result into 0. A DBNull value, or a count
                ' beyond the Integer range, raises an error instead.
                intResult = CInt(Command.ExecuteScalar())
            End Using
        Catch ex As Exception
            Dim msg As String = $"Error in ExecuteScalar -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return intResult
    End Function
    ''' <summary>
    ''' Given a Full DBF File, this function checks if the given file is a valid DBF File.
    ''' The validation is done by checking the File Type.
    ''' </summary>
    ''' <param name="FileFullName">Full File Path of Such file.</param>
    ''' <returns>True if it the given file is a valid DBF file, otherwise returns false.</returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function IsValidDBFFile(FileFullName As String) As Boolean
        Try
            ' Only the extension is checked, in any letter case. The file is neither opened nor
            ' required to exist, and any other extension falls through to the default False.
            If UCase(Path.GetExtension(FileFullName)) = ".DBF" Then Return True
        Catch ex As Exception
            Dim msg As String = $"Error in IsValidDBFFile -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    ''' <summary>
    ''' Gets the Schema fields of the given query table schema.
    ''' </summary>
    ''' <param name="Connection">Database Connection Object. Note that this connection object must be open.</param>
    ''' <param name="Query">Access Table Query.</param>
    ''' <returns>Original Schema Table containing the field ColumnSize, AllowDBNulls, IsReadOnly, ProviderType, IsRowVersion, ColumnName, BaseColumnName.
    ''' Please note that the resulting table is a sole table containing all the field names and properties.</returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function GetSchemaTable(Connection As OleDbConnection, Query As String) As DataTable
        Dim resultTable As DataTable = Nothing
        Dim datareader As OleDbDataReader
        Try
            Using command As New OleDbCommand(Query, Connection)
                ' The query is executed only to obtain the column schema. The rows themselves are
                ' not returned.
                datareader = command.ExecuteReader()
                resultTable = datareader.GetSchemaTable
                datareader.Close()
            End Using
        Catch ex As Exception
            Dim msg As String = $"Error in GetSchemaTable -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return resultTable
    End Function
    ''' <summary>
    ''' Gets the Schema table of the given query.
    ''' </summary>
    ''' <param name="DBFPath">Access DB File.</param>
    ''' <param name="Query">Access SQL Query.</param>
    ''' <returns>Original Schema Table containing the field ColumnSize, AllowDBNulls, IsReadOnly, ProviderType, IsRowVersion, ColumnName, BaseColumnName.
    ''' Please note that the resulting table is a sole table containing all the field names and properties.</returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function GetSchemaTable(DBFPath As String, Query As String) As DataTable
        Dim resultTable As DataTable = Nothing
        Try
            Using connection As New OleDbConnection(DBFConnectionString(DBFPath))
                With connection
                    .Open()
                    resultTable = GetSchemaTable(connection, Query)
                    .Close()
                End With
            End Using
        Catch ex As Exception
            Dim msg As String = $"Error in GetSchemaTable -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return resultTable
    End Function
End Class
End Namespace
