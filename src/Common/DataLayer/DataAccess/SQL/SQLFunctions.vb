Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Common.DataLayer.DataAccess.SQL
''' <summary>
''' Métodos de acceso a datos
''' </summary>
Public Class SQLFunctions

    ''' <summary>
    ''' Obtiene el último identificador asignado a una tabla
    ''' </summary>
    ''' <param name="TableName">Nombre de la tabla</param>
    ''' <param name="FieldName">Nombre del campo donde se almacena el valor</param>
    ''' <param name="SQLFilter">Filtro SQL opcional</param>
    ''' <param name="ConnectionString">Cadena de conexión SQL</param>
    ''' <returns>Último valor asignado</returns>
    Public Shared Function GetLastAssignedKey(ByVal TableName As String, ByVal FieldName As String, ByVal SQLFilter As String, ByVal ConnectionString As String) As Object
        ' The validation failure below is thrown inside this Try, so the caller receives it
        ' re-wrapped with the "Error al obtener valor" prefix, like any database error.
        Try
            If Not String.IsNullOrEmpty(TableName) AndAlso Not String.IsNullOrEmpty(FieldName) AndAlso Not String.IsNullOrEmpty(ConnectionString) Then
                Dim strSQL As String

                ' SQLFilter is only the condition, without the WHERE keyword. For example,
                ' FieldName "Id", TableName "Orders" and filter "Type = 2" give "SELECT Max(Id)
                ' FROM Orders WHERE Type = 2".
                If Not String.IsNullOrEmpty(SQLFilter) Then
                    strSQL = String.Format("SELECT Max({0}) FROM {1} WHERE {2}", FieldName, TableName, SQLFilter)
                Else
                    strSQL = String.Format("SELECT Max({0}) FROM {1}", FieldName, TableName)
                End If

                ' The value comes back untyped as the single scalar of the query, and SQL MAX
                ' yields NULL when no row matches.
                Return SQLDisconectedSchema.ExecuteScalar(strSQL, ConnectionString)
            Else
                Throw New Exception("Argumento no válido")
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Error al obtener valor: {0}", ex.Message))
            ' Only the original message is carried into the new exception; the original exception
            ' is not attached as its inner exception.
            Throw New Exception(String.Format("Error al obtener valor: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Connects with the given credentials rather than the global configuration. It returns True on
    ''' success; any failure is thrown, so False is never returned.
    ''' </summary>
    Public Shared Function BackupDatabase(ByVal BackupFileFullName As String, ByVal Server As String, ByVal User As String, ByVal Password As String, ByVal Database As String) As Boolean
        Dim connString As String
        Try
            connString = SqlHelper.BuildSQLConnectionString(Server, User, Password, Database)

            ' A null argument becomes an empty string. A "]" in the database name is doubled for
            ' the bracketed identifier (a]b becomes [a]]b]), and a quote in the path is doubled
            ' for the N'...' literal. WITH INIT overwrites the backup sets already in the file.
            SQLDisconectedSchema.ExecuteNonQuery(String.Format("BACKUP DATABASE [{0}] TO DISK = N'{1}' WITH INIT", If(Database, String.Empty).Replace("]", "]]"), If(BackupFileFullName, String.Empty).Replace("'", "''")), connString, 0)

            Return True
        Catch ex As Exception
            Console.WriteLine(String.Format("Error al realizar el backup: {0}", ex.Message))
            Throw New Exception(String.Format("Error al realizar el backup: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Meant to run before RestoreDatabase. RESTORE FILELISTONLY returns one row per file stored in
    ''' the backup, and RestoreDatabase reads their LogicalName column.
    ''' </summary>
    Public Shared Function InfoBackUpToRestore(ByVal archivoBAK As String) As DataTable
        Dim dtInfoBAK As DataTable
        Try
            Dim Server As String = [GLOBAL].CONFIG.Server
            Dim User As String = [GLOBAL].CONFIG.Username
            Dim Password As String = [GLOBAL].CONFIG.Password
            ' The connection targets master because the database being restored may not exist yet.
            Dim connString As String = SqlHelper.BuildSQLConnectionString(Server, User, Password, "master")

            dtInfoBAK = SQLDisconectedSchema.ExecuteDatatable("  RESTORE FILELISTONLY FROM DISK = N'" + If(archivoBAK, String.Empty).Replace("'", "''") + "'", connString)

            Return dtInfoBAK
        Catch ex As Exception
            Console.WriteLine(String.Format("Error al obtener la información del backup: {0}", ex.Message))
            Throw New Exception(String.Format("Error al obtener la información del backup: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' dtInfoBackUp must have at least two rows: the first logical file is moved to a _Data.mdf
    ''' file, the second to a _Log.ldf file. With fewer rows the index throws and the error is
    ''' re-wrapped below.
    ''' </summary>
    Public Shared Function RestoreDatabase(ByVal nombreBase As String, ByVal archivoBAK As String, ByVal directRestauro As String, ByVal dtInfoBackUp As DataTable) As Boolean
        Try
            Dim Server As String = [GLOBAL].CONFIG.Server
            Dim User As String = [GLOBAL].CONFIG.Username
            Dim Password As String = [GLOBAL].CONFIG.Password
            Dim connString As String = SqlHelper.BuildSQLConnectionString(Server, User, Password, "master")

            Dim row1 As String = dtInfoBackUp.Rows(0).Item("LogicalName").ToString.Trim.Replace("'", "''")
            Dim row2 As String = dtInfoBackUp.Rows(1).Item("LogicalName").ToString.Trim.Replace("'", "''")
            Dim bakFile As String = If(archivoBAK, String.Empty).Replace("'", "''")
            ' directRestauro is joined directly to the name, so it must end with a path separator.
            ' For example, "D:\Data\" and "Sales" give D:\Data\Sales_Data.mdf and
            ' D:\Data\Sales_Log.ldf.
            Dim restorePath As String = (directRestauro & nombreBase).Replace("'", "''")

            ' FILE = 1 restores the first backup set in the file. REPLACE overwrites an existing
            ' database of the same name, and STATS = 50 reports progress at every 50 percent.
            SQLDisconectedSchema.ExecuteNonQuery("RESTORE DATABASE [" + If(nombreBase, String.Empty).Replace("]", "]]") + "] " +
                                                "FROM  DISK = N'" + bakFile + "' " +
                                                "WITH  FILE = 1,  " +
                                                "MOVE N'" + row1 + "' TO " + "N'" + restorePath + "_Data.mdf',  " +
                                                "MOVE N'" + row2 + "' TO " + "N'" + restorePath + "_Log.ldf',  " +
                                                "REPLACE,  STATS = 50", connString)

            Return True
        Catch ex As Exception
            Console.WriteLine(String.Format("Error al restaurar el backup: {0}", ex.Message))
            Throw New Exception(String.Format("Error al restaurar el backup: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Obtiene el nombre del servidor SQL
    ''' </summary>
    ''' <param name="Server">Servidor</param>
    ''' <param name="User">Usuario</param>
    ''' <param name="Password">Password</param>
    ''' <param name="Database">Nombre de la base de datos</param>
    ''' <returns>Nombre del servidor</returns>
    Public Shared Function GetSQLServerName(ByVal Server As String, ByVal User As String, ByVal Password As String, ByVal Database As String) As String
        Dim value As Object
        Dim strServername As String = Nothing

        Try
            Dim connString As String = PROCNASA.DataAccess.SqlHelper.BuildSQLConnectionString(Server, User, Password, Database)

            ' @@SERVERNAME gives the name of the instance the connection reached, which can differ
            ' from the Server text passed in.
            value = SQLDisconectedSchema.ExecuteScalar("SELECT @@SERVERNAME", connString)

            ' When the query yields no value the method returns Nothing rather than an empty
            ' string.
            If (Not value Is Nothing) Then
                strServername = value.ToString.Trim
            End If


        Catch ex As Exception
            Console.WriteLine(String.Format("Error al obtener el nombre del servidor: {0}", ex.Message))
            Throw New Exception(String.Format("Error al obtener el nombre del servidor: {0}", ex.Message))
        End Try

        Return strServername
    End Function

    ''' <summary>
    ''' WHERE 1=0 matches no rows, so the result carries only the column layout of the table. This
    ''' overload has no Try, so errors reach the caller unwrapped.
    ''' </summary>
    Public Shared Function GetSchemaColumnTable(ByVal TableName As String, ByVal ConnectionString As String) As DataTable
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE 1=0", TableName)
        Dim dtb As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, ConnectionString)

        ' The result is named after the source table, since a table loaded from a query has no
        ' such name of its own.
        dtb.TableName = TableName

        Return dtb
    End Function

    ''' <summary>
    ''' Same schema query, but run through the caller's transaction object so it shares that
    ''' transaction's connection.
    ''' </summary>
    Public Shared Function GetSchemaColumnTable(ByVal TableName As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As DataTable
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE 1=0", TableName)
        Dim dtb As DataTable = Transaction.ExecuteDatable(strSQL)

        dtb.TableName = TableName

        Return dtb
    End Function

End Class
End Namespace
