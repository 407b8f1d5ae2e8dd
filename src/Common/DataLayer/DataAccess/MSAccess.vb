Imports System.Data.OleDb
Imports System.IO

Namespace Common.DataLayer.DataAccess
''' <summary>
''' Helpers for password-protected Access files read through the Jet OLE DB provider. Failures are
''' rethrown as a plain Exception carrying a text prefix and the original message. Callers see only
''' that message, not the original exception type.
''' </summary>
Public Class MSAccess
    ''' <summary>
    ''' Test the connection to the Database
    ''' </summary>
    ''' <param name="MdbFile">Source location of the MdbFile, this can be Network or local drive</param>
    ''' <param name="Password">Database Password</param>
    ''' <returns>True if there are no errors, otherwise throws an error.</returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function TestConnection(MdbFile As String, Password As String) As Boolean
        Try
            Using AccessConnection As New OleDbConnection(AccessConnectionString(MdbFile, Password))
                With AccessConnection
                    .Open()
                    .Close()
                End With
                Return True
            End Using
        Catch ex As Exception
            Dim msg As String = "Error in TestConnection -> " & ex.Message
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>Get the ConnectionString for the given Access DB file.</summary>
    ''' <param name="MdbFile">Pass the DBFullFileName as parameter.</param>
    ''' <param name="Password">Password of the database.</param>
    ''' <returns>Connection string.</returns>
    Public Shared Function AccessConnectionString(MdbFile As String, Password As String) As String
        Try
            ' The file path and password are quoted as needed when they are added to the connection string.
            Dim builder As New OleDbConnectionStringBuilder()
            builder.Provider = "Microsoft.JET.OLEDB.4.0"
            builder.DataSource = MdbFile
            builder("Jet OLEDB:Database Password") = Password
            Return builder.ConnectionString
        Catch ex As Exception
            Dim msg As String = $"Error in AccessConnectionString -> {ex.Message}"
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    ''' <summary>
    ''' Gets the Table Catalog of the MSAccess File
    ''' </summary>
    ''' <param name="MdbFile">Microsoft Access DB File</param>
    ''' <param name="Password">Database Password.</param>
    ''' <returns>List of String Items containing the names of all tables Table Catalog.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTableCatalog(MdbFile As String, Password As String) As List(Of String)
        Dim dataResult As DataTable
        Dim objConnection As OleDbConnection
        ' The four restriction slots are catalog, schema, table name and table type. Only the type
        ' is set, so every table in the file is listed whatever its name.
        Dim restrictions(3) As String
        Dim listResult As List(Of String) = Nothing
        Try
            Dim connectionstring = AccessConnectionString(MdbFile, Password)
            Using Connection As New OleDbConnection(connectionstring)
                objConnection = Connection
                With objConnection
                    .Open()
                    ' "TABLE" leaves out views and the provider's system tables, which carry other
                    ' type values.
                    restrictions(3) = "TABLE" 'SPECIFY TO RETURN ONLY TABLES
                    dataResult = .GetSchema("Tables", restrictions)
                End With
                ' When the file has no tables the method returns Nothing rather than an empty
                ' list, so callers must test for Nothing.
                If Not dataResult Is Nothing AndAlso dataResult.Rows.Count > 0 Then
                    Dim objList As New List(Of String)()
                    For Each datarow As DataRow In dataResult.Rows
                        ' Names are trimmed, so a listed name may differ from the stored one if it
                        ' has leading or trailing spaces.
                        objList.Add(datarow("TABLE_NAME").ToString.Trim)
                    Next
                    listResult = objList
                Else
                    objConnection.Close()
                    objConnection = Nothing
                End If
            End Using
        Catch ex As Exception
            Dim msg As String = "Error in GetTableCatalog -> " & ex.Message
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return listResult
    End Function
    ''' <summary>
    ''' Given an Access Datafile, this method returns a list of 100 items which contains
    ''' the given table name.
    ''' </summary>
    ''' <param name="MdbFile">MsAccess Data File</param>
    ''' <param name="Password">Database Password</param>
    ''' <param name="TableName">Table Name.</param>
    ''' <param name="ProgressMaximum">Returns the maximum number of items in the table.</param>
    ''' <param name="ProgressValue">Reference to the current progress value.</param>
    ''' <returns>Data Table containing a subset of the desired table. </returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function GetTop100DataTable(MdbFile As String, Password As String, TableName As String, ByRef ProgressMaximum As Integer, ByRef ProgressValue As Integer) As DataTable
        Dim datareader As OleDbDataReader
        Dim resultTable As DataTable = Nothing
        Dim schematable As DataTable
        Dim datatable As DataTable
        Dim dataRow As DataRow
        Try
            Using connection As New OleDbConnection(AccessConnectionString(MdbFile, Password))
                With connection
                    .Open()
                    ' The maximum is fixed at 100 rather than counted. A table with 40 rows leaves
                    ' ProgressValue at 40, short of the maximum.
                    ProgressMaximum = 100 'The result is only 100 items on this function.
                    ProgressValue = 0
                    ' Closing brackets in the name are doubled inside the brackets, so "A]B"
                    ' becomes "[A]]B]". The name is built into the text, not passed as a
                    ' parameter.
                    Dim Query As String = "SELECT TOP 100 * FROM [" & Replace(TableName, "]", "]]") & "]"
                    Using command As New OleDbCommand(Query, connection)
                        ' With CloseConnection, closing the reader also closes the connection. The
                        ' Using block still disposes it afterward.
                        datareader = command.ExecuteReader(CommandBehavior.CloseConnection)
                        schematable = datareader.GetSchemaTable()
                        If Not schematable Is Nothing AndAlso schematable.Rows.Count > 0 Then
                            datatable = New DataTable()
                            For Each datarowHelper As DataRow In schematable.Rows
                                ' Columns follow the reader's schema order, so the value array
                                ' from GetValues matches them by ordinal.
                                datatable.Columns.Add(datarowHelper("ColumnName").ToString(), Type.GetType(datarowHelper("DataType").ToString()))
                            Next
                        Else
                            Throw New Exception("Unable to retrieve Table Structure")
                        End If
                        If datareader.HasRows Then
                            While datareader.Read()
                                dataRow = datatable.NewRow()
                                Dim collection(datatable.Columns.Count - 1) As Object
                                datareader.GetValues(collection)
                                dataRow.ItemArray = collection
                                datatable.Rows.Add(dataRow)
                                If ProgressValue < ProgressMaximum Then ProgressValue = ProgressValue + 1
                            End While
                        End If
                        datareader.Close()
                    End Using
                End With
            End Using
            resultTable = datatable
        Catch ex As Exception
            Dim msg As String = "Error in AccessTop100DataTable -> " & ex.Message
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return resultTable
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
            ' Unlike the dBASE helper, the string here is used as a complete connection string and
            ' not as a file path.
            Using Connection As New OleDbConnection(ConnectionString)
                With Connection
                    .Open()
                    resultTable = ExecuteDataTable(Connection, Query, ProgressMaximum, ProgressValue)
                    .Close()
                End With
            End Using
        Catch ex As Exception
            Dim msg As String = "Error in Access.ExecuteDataTable -> " & ex.Message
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
            ' A failed count is ignored so that the rows are still read. In that case
            ' ProgressMaximum and ProgressValue keep whatever the caller passed in. This also
            ' means a query without " FROM" is accepted here, unlike the dBASE version.
            Try
                ' Everything from " FROM" onward is reused, up to a final ORDER BY. For example, "SELECT A FROM T" gives
                ' "SELECT COUNT(*) FROM T".
                Dim q As String = $"SELECT COUNT(*){Mid(Query, InStr(Query.ToUpper, " FROM", CompareMethod.Binary))}"
                If InStrRev(q.ToUpper, " ORDER BY", -1, CompareMethod.Binary) > 0 Then q = Left(q, InStrRev(q.ToUpper, " ORDER BY", -1, CompareMethod.Binary) - 1)
                ProgressMaximum = ExecuteScalar(Connection, q)
                ProgressValue = 0
            Catch ex As Exception
                'Do nothing.
            End Try
            Using Command As New OleDbCommand(Query, Connection)
                datareader = Command.ExecuteReader()
                schematable = datareader.GetSchemaTable
                If Not schematable Is Nothing AndAlso schematable.Rows.Count > 0 Then
                    datatable = New DataTable()
                    For Each datarowHelper As DataRow In schematable.Rows
                        datatable.Columns.Add(datarowHelper("ColumnName").ToString(), Type.GetType(datarowHelper("DataType").ToString()))
                    Next
                Else
                    Throw New Exception("Unable to retrieve Table Structure")
                End If
                If datareader.HasRows Then
                    While datareader.Read()
                        dataRow = datatable.NewRow()
                        Dim collection(datatable.Columns.Count - 1) As Object
                        datareader.GetValues(collection)
                        dataRow.ItemArray = collection
                        datatable.Rows.Add(dataRow)
                        ' If the count failed and the caller passed a maximum of 0, ProgressValue
                        ' never advances.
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
            Using Connection As New OleDbConnection(ConnectionString)
                With Connection
                    .Open()
                    intResult = ExecuteScalar(Connection, Query)
                End With
            End Using
        Catch ex As Exception
            Dim msg As String = "Error in Access.ExecuteDataTable -> " & ex.Message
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
                ' beyond the Integer range, raises an error.
                intResult = CInt(Command.ExecuteScalar())
            End Using
        Catch ex As Exception
            Dim msg As String = "Error in Access.ExecuteDataTable -> " & ex.Message
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
        Return intResult
    End Function
    ''' <summary>
    ''' Given a Full Access File, this function checks if the given file is a valid Access File.
    ''' The validation is done by checking the File Type.
    ''' </summary>
    ''' <param name="FileFullName">Full File Path of Such file.</param>
    ''' <returns>True if it the given file is a valid Access file, otherwise returns false.</returns>
    ''' <remarks>This method does not hide the error, therefore if the connection fails, then an exception is thrown.
    ''' Note that the thrown exception contains the original exception message.</remarks>
    Public Shared Function IsValidMSAccessFile(FileFullName As String) As Boolean
        Try
            ' Only the .MDB extension counts, in any letter case. Files ending in .accdb return
            ' False, and the file content is never checked.
            If UCase(Path.GetExtension(FileFullName)) = ".MDB" Then Return True
        Catch ex As Exception
            Dim msg As String = "Error in Access.ExecuteDataTable -> " & ex.Message
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
End Class
End Namespace
