Imports LORVAVEX.PROCNASA

Namespace Common.DataLayer.DataAccess.SQL
''' <summary>
''' Clase para la exxtracción, creación y manipulación de datos en SQLServer
''' </summary>
Public Class SQLDisconectedSchema

    ''' <summary>
    ''' Ejecuta un SELECT
    ''' </summary>
    ''' <param name="SelectStatement">Sentencia SQL</param>
    ''' <param name="ConnectionString">Cadena de conexión SQL</param>
    Public Shared Function ExecuteDatatable(ByVal SelectStatement As String, ByVal ConnectionString As String) As DataTable
        Dim ConnectionSQL As SqlClient.SqlConnection = Nothing
        Dim SQLReader As SqlClient.SqlDataReader = Nothing
        Try
            If Not SelectStatement Is Nothing AndAlso SelectStatement.Trim <> String.Empty AndAlso Not ConnectionString Is Nothing AndAlso ConnectionString.Trim <> String.Empty Then

                Dim dtbNewData As DataTable          'Tabla que almacena una fila de datos extraidas de la base de datos
                Dim dtbSQLTableStructure As DataTable     'Tabla que almacena los datos a retornar (con todos los datos extraidos)
                Dim SchemaTable As DataTable
                Dim Row As DataRow

                'SchemaTable almacena los datos de las columnas de la tabla especificada del sentencia sql a ejecutar
                ConnectionSQL = New SqlClient.SqlConnection(ConnectionString)
                ConnectionSQL.Open()

                Dim SCMD As New SqlClient.SqlCommand(SelectStatement, ConnectionSQL)

                SQLReader = SCMD.ExecuteReader
                SchemaTable = SQLReader.GetSchemaTable

                If Not SchemaTable Is Nothing AndAlso SchemaTable.Rows.Count > 0 Then
                    'Se genera la estructura de la tabla
                    dtbNewData = New DataTable
                    dtbSQLTableStructure = dtbNewData

                    For Each Row In SchemaTable.Rows
                        dtbSQLTableStructure.Columns.Add(Row("ColumnName").ToString, Type.GetType(Row("DataType").ToString))
                    Next
                Else
                    Throw New Exception("La tabla a consultar debe tener al menos una columna")
                End If

                While SQLReader.Read
                    Row = dtbSQLTableStructure.NewRow

                    Dim RowValues(dtbSQLTableStructure.Columns.Count - 1) As Object
                    SQLReader.GetValues(RowValues)

                    Row.ItemArray = RowValues

                    dtbSQLTableStructure.Rows.Add(Row)
                End While

                SQLReader.Close()
                ConnectionSQL.Close()
                ConnectionSQL.Dispose()

                Return dtbSQLTableStructure
            Else
                Throw New Exception("Argumentos no válidos")
            End If

        Catch ex As Exception
            Console.WriteLine(String.Format("Error al ejecutar el SELECT: {0}", ex.Message))
            Throw New Exception(String.Format("Error al ejecutar el SELECT: {0}", ex.Message))
        Finally
            If Not SQLReader Is Nothing Then SQLReader.Close()
            If Not ConnectionSQL Is Nothing Then ConnectionSQL.Dispose()
        End Try
    End Function

    Public Shared Function ExecuteDatatable(ByVal SelectStatement As String, ByVal ConnectionString As String, ByRef ProgressMaximum As Integer, ByRef ProgressValue As Integer) As DataTable
        Dim ConnectionSQL As SqlClient.SqlConnection = Nothing
        Dim SQLReader As SqlClient.SqlDataReader = Nothing
        Try
            If Not SelectStatement Is Nothing AndAlso SelectStatement.Trim <> String.Empty AndAlso Not ConnectionString Is Nothing AndAlso ConnectionString.Trim <> String.Empty Then

                Dim dtbNewData As DataTable                      'Tabla que almacena una fila de datos extraidas de la base de datos
                Dim dtbSQLTableStructure As DataTable            'Tabla que almacena los datos a retornar (con todos los datos extraidos)
                Dim SchemaTable As DataTable
                Dim SCMD As SqlClient.SqlCommand
                Dim Row As DataRow

                'SchemaTable almacena los datos de las columnas de la tabla especificada del sentencia sql a ejecutar
                ConnectionSQL = New SqlClient.SqlConnection(ConnectionString)
                ConnectionSQL.Open()

                Try
                    Dim CountSource As String = Mid(SelectStatement, InStr(SelectStatement.ToUpper, "FROM"))
                    If InStrRev(CountSource.ToUpper, "ORDER BY") > 0 Then CountSource = CountSource.Substring(0, InStrRev(CountSource.ToUpper, "ORDER BY") - 1)
                    SCMD = New SqlClient.SqlCommand("SELECT COUNT(*) " & CountSource, ConnectionSQL)

                    ProgressMaximum = CInt(SCMD.ExecuteScalar())
                Catch
                    ProgressMaximum = 0
                End Try
                ProgressValue = 0

                SCMD = New SqlClient.SqlCommand(SelectStatement, ConnectionSQL)

                SQLReader = SCMD.ExecuteReader
                SchemaTable = SQLReader.GetSchemaTable

                If Not SchemaTable Is Nothing AndAlso SchemaTable.Rows.Count > 0 Then
                    'Se genera la estructura de la tabla
                    dtbNewData = New DataTable
                    dtbSQLTableStructure = dtbNewData

                    For Each Row In SchemaTable.Rows
                        dtbSQLTableStructure.Columns.Add(Row("ColumnName").ToString, Type.GetType(Row("DataType").ToString))
                    Next
                Else
                    Throw New Exception("La tabla a consultar debe tener al menos una columna")
                End If

                While SQLReader.Read
                    Row = dtbSQLTableStructure.NewRow

                    Dim RowValues(dtbSQLTableStructure.Columns.Count - 1) As Object
                    SQLReader.GetValues(RowValues)

                    Row.ItemArray = RowValues

                    dtbSQLTableStructure.Rows.Add(Row)

                    If ProgressValue < ProgressMaximum Then
                        ProgressValue += 1
                    End If

                End While

                SQLReader.Close()
                ConnectionSQL.Close()
                ConnectionSQL.Dispose()

                Return dtbSQLTableStructure
            Else
                Throw New Exception("Argumentos no válidos")
            End If

        Catch ex As Exception
            Console.WriteLine(String.Format("Error al ejecutar el SELECT: {0}", ex.Message))
            Throw New Exception(String.Format("Error al ejecutar el SELECT: {0}", ex.Message))
        Finally
            If Not SQLReader Is Nothing Then SQLReader.Close()
            If Not ConnectionSQL Is Nothing Then ConnectionSQL.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Ejecuta un SELECT retornando el primer valor de la primera fila
    ''' </summary>
    ''' <param name="Query">Sentencia Select</param>
    ''' <param name="Connectionstring">Cadena de sonexión SQL</param>
    ''' <returns>Obteto con el valor retornado</returns>
    Public Shared Function ExecuteScalar(ByVal Query As String, ByVal Connectionstring As String) As Object
        Return SQLDisconectedSchema.ExecuteScalar(Query, Connectionstring, 30)
    End Function


    ''' <summary>
    ''' Ejecuta un SELECT retornando el primer valor de la primera fila
    ''' </summary>
    ''' <param name="Query">Sentencia Select</param>
    ''' <param name="Connectionstring">Cdena de conexión SQL</param>
    ''' <param name="CommandTimeout">Tiempo máximo de espera</param>
    ''' <returns>Objeto con el valor retornado</returns>
    Public Shared Function ExecuteScalar(ByVal Query As String, ByVal Connectionstring As String, ByVal CommandTimeout As Integer) As Object
        Dim ReturnValue As Object

        '-- Abre la conexión para ejecutar la acción solicitada
        Dim cnn As SqlClient.SqlConnection = Nothing

        Try
            If Not String.IsNullOrEmpty(Query) AndAlso Not String.IsNullOrEmpty(Connectionstring) Then

                cnn = New SqlClient.SqlConnection(Connectionstring)
                cnn.Open()

                Using cmd As New SqlClient.SqlCommand(Query)
                    cmd.Connection = cnn
                    cmd.CommandTimeout = CommandTimeout

                    ReturnValue = cmd.ExecuteScalar()
                End Using
            Else
                Throw New ArgumentException("Argumentos no válidos")
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("Error al ejecutar el SELECT {0}:  {1}", Query, ex.Message)

            Console.WriteLine(Message)

            Throw New Exception(Message)
        Finally
            '-- Si la conexión está abierta la cierra
            If cnn IsNot Nothing AndAlso cnn.State = ConnectionState.Open Then
                cnn.Close()
                cnn.Dispose()
            End If
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Ejecuta un UPDATE, INSERT, DELETE, UPSERT...
    ''' </summary>
    ''' <param name="Query">Sentencia INSERT, UPDATE, DELETE, UPSERT...</param>
    ''' <param name="Connectionstring">Cadena de conexión SQL</param>
    ''' <returns>Número de registros afectados por la sentencia SQL</returns>
    Public Shared Function ExecuteNonQuery(ByVal Query As String, ByVal Connectionstring As String) As Integer

        Dim ReturnValue As Integer

        '-- Abre la conexión para ejecutar la acción solicitada
        Dim cnn As SqlClient.SqlConnection = Nothing

        Try
            If Not String.IsNullOrEmpty(Query) AndAlso Not String.IsNullOrEmpty(Connectionstring) Then

                cnn = New SqlClient.SqlConnection(Connectionstring)
                cnn.Open()

                Using cmd As New SqlClient.SqlCommand(Query)
                    cmd.Connection = cnn

                    ReturnValue = cmd.ExecuteNonQuery()
                End Using
            Else
                Throw New ArgumentException("Argumentos no válidos")
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("Error al ejecutar la sentencia SQL:  {0}", ex.Message)

            Console.WriteLine(Message)

            Throw New Exception(Message)
        Finally
            '-- Si la conexión está abierta la cierra
            If cnn IsNot Nothing AndAlso cnn.State = ConnectionState.Open Then
                cnn.Close()
                cnn.Dispose()
            End If
        End Try

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Ejecuta un UPDATE, INSERT, DELETE, UPSERT...
    ''' </summary>
    ''' <param name="Query">Sentencia INSERT, UPDATE, DELETE, UPSERT...</param>
    ''' <param name="Connectionstring">Cadena de conexión SQL</param>
    ''' <param name="Timeout">Expresado en segundos. Cero significa que no hay límite y debería evitarse, ya que podría provocar un bloqueo indefinido mientras se espera que se complete el comando. El predeterminado es de 30 segundos.</param>
    ''' <returns>Número de registros afectados por la sentencia SQL</returns>
    Public Shared Function ExecuteNonQuery(ByVal Query As String, ByVal Connectionstring As String, ByVal Timeout As Integer) As Integer
        Dim ReturnValue As Integer

        '-- Abre la conexión para ejecutar la acción solicitada
        Dim cnn As SqlClient.SqlConnection = Nothing

        Try
            If Not String.IsNullOrEmpty(Query) AndAlso Not String.IsNullOrEmpty(Connectionstring) Then

                cnn = New SqlClient.SqlConnection(Connectionstring)
                cnn.Open()

                Using cmd As New SqlClient.SqlCommand(Query)
                    cmd.Connection = cnn
                    cmd.CommandTimeout = Timeout
                    ReturnValue = cmd.ExecuteNonQuery()
                End Using
            Else
                Throw New ArgumentException("Argumentos no válidos")
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("Error al ejecutar la sentencia SQL:  {0}", ex.Message)

            Console.WriteLine(Message)

            Throw New Exception(Message)
        Finally
            '-- Si la conexión está abierta la cierra
            If cnn IsNot Nothing AndAlso cnn.State = ConnectionState.Open Then
                cnn.Close()
                cnn.Dispose()
            End If
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Obtiene los datos de un procedimiento almacenado
    ''' </summary>
    ''' <param name="SPName">Nombre del procedimiento almacenado</param>
    ''' <param name="ConnectionString">Cdena de conexión SQL</param>
    ''' <returns>DataTable con los datos del SELECT</returns>
    Public Shared Function GetTableFromStoredProcedure(ByVal SPName As String, ByVal ConnectionString As String) As DataTable
        Return SQLDisconectedSchema.GetTableFromStoredProcedure(SPName, Nothing, ConnectionString)
    End Function

    ''' <summary>
    ''' Obtiene los datos de un procedimiento almacenado
    ''' </summary>
    ''' <param name="SPName">Nombre del procedimiento almacenado</param>
    ''' <param name="ParameterValues">Conjunto de pares (nombre, valor) para cada parámetro</param>
    ''' <param name="ConnectionString">Cadena de conexión SQL</param>
    ''' <returns>DataTable con los datos del SELECT</returns>
    Public Shared Function GetTableFromStoredProcedure(ByVal SPName As String, ByVal ParameterValues As Hashtable, ByVal ConnectionString As String) As DataTable
        Try
            If Not String.IsNullOrEmpty(SPName) AndAlso Not String.IsNullOrEmpty(ConnectionString) Then
                Dim dtbNewData As DataTable                      'Tabla que almacena una fila de datos extraidas de la base de datos
                Dim dtbSQLTableStructure As DataTable            'Tabla que almacena los datos a retornar (con todos los datos extraidos)
                Dim ConnectionSQL As SqlClient.SqlConnection
                Dim cmd As SqlClient.SqlCommand
                Dim SQLReader As SqlClient.SqlDataReader
                Dim SchemaTable As DataTable
                Dim Row As DataRow
                Dim key As Object

                'SchemaTable almacena los datos de las columnas de la tabla especificada del sentencia sql a ejecutar
                ConnectionSQL = New SqlClient.SqlConnection(ConnectionString)
                ConnectionSQL.Open()

                cmd = New SqlClient.SqlCommand(SPName, ConnectionSQL)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 120

                If Not ParameterValues Is Nothing Then
                    If ParameterValues.Count > 0 Then
                        For Each key In ParameterValues.Keys
                            cmd.Parameters.AddWithValue(key.ToString, ParameterValues(key))
                        Next
                    End If
                End If

                SQLReader = cmd.ExecuteReader
                SchemaTable = SQLReader.GetSchemaTable

                If Not SchemaTable Is Nothing AndAlso SchemaTable.Rows.Count > 0 Then
                    'Se genera la estructura de la tabla
                    dtbNewData = New DataTable
                    dtbSQLTableStructure = dtbNewData

                    For Each Row In SchemaTable.Rows
                        dtbSQLTableStructure.Columns.Add(Row("ColumnName").ToString, Type.GetType(Row("DataType").ToString))
                    Next
                Else
                    Throw New Exception("La tabla a consultar debe tener al menos una columna")
                End If

                While SQLReader.Read
                    Row = dtbSQLTableStructure.NewRow

                    Dim RowValues(dtbSQLTableStructure.Columns.Count - 1) As Object
                    SQLReader.GetValues(RowValues)

                    Row.ItemArray = RowValues

                    dtbSQLTableStructure.Rows.Add(Row)
                End While

                SQLReader.Close()
                ConnectionSQL.Close()
                ConnectionSQL.Dispose()

                Return dtbSQLTableStructure
            Else
                Throw New Exception("Argumentos no válidos")
            End If

        Catch ex As Exception
            Console.WriteLine(String.Format("Error al ejecutar el SELECT: {0}", ex.Message))
            Throw New Exception(String.Format("Error al ejecutar el SELECT: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Ejecuta un procedimiento almacenado
    ''' </summary>
    ''' <param name="SPName">Nombre del procedimiento</param>
    ''' <param name="ParameterValues">Hashtable que contiene los parámetros y valores del PA</param>
    ''' <param name="ConnectionString">Cadena de conexión SQL</param>
    ''' <returns>Objeto devuelto como resultado</returns>
    Public Shared Function ExecuteStoredProcedure(ByVal SPName As String, ByVal ParameterValues As Hashtable, ByVal ConnectionString As String) As Object
        Try
            If Not String.IsNullOrEmpty(SPName) AndAlso Not String.IsNullOrEmpty(ConnectionString) Then
                Dim oConnection As SqlClient.SqlConnection
                Dim ReturnValue As Object
                Dim key As Object

                'Se obtinen los datos de la tabla
                oConnection = New SqlClient.SqlConnection(ConnectionString)
                oConnection.Open()

                Using oCommand As New SqlClient.SqlCommand(SPName, oConnection)
                    oCommand.CommandType = CommandType.StoredProcedure
                    oCommand.CommandTimeout = 90

                    If Not ParameterValues Is Nothing Then
                        If ParameterValues.Count > 0 Then
                            For Each key In ParameterValues.Keys
                                oCommand.Parameters.AddWithValue(key.ToString, ParameterValues(key))
                            Next
                        End If
                    End If

                    ReturnValue = oCommand.ExecuteScalar
                End Using

                oConnection.Close()
                oConnection.Dispose()

                Return ReturnValue
            Else
                Throw New Exception("Argumentos no válidos")
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("Error al cargar la tabla desde SQLServer:  {0}", ex.Message)

            Console.WriteLine(Message)

            Throw New Exception(Message)
        End Try
    End Function

    ''' <summary>
    ''' Verifica si la tabla especificada existe en la base de datos
    ''' </summary>
    ''' <param name="Tablename">Nombre de la tabla que se desea verificar si existe</param>
    ''' <param name="ConnectionString">Cadena de conexión SQL</param>
    ''' <returns>TRUE si existe, FALSE si no existe</returns>
    Public Shared Function TableExists(ByVal Tablename As String, ByVal ConnectionString As String) As Boolean
        Try
            Dim psSql As New System.Text.StringBuilder

            psSql.AppendFormat("SELECT COUNT(*) FROM sys.objects WHERE type_desc = 'USER_TABLE' AND name = '{0}'", If(Tablename, String.Empty).Replace("'", "''"))

            If CInt(SQLDisconectedSchema.ExecuteScalar(psSql.ToString(), ConnectionString)) > 0 Then
                Dim ret As Boolean = True
                Return ret
            Else
                Dim ret As Boolean = False
                Return ret
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Error al verificar la existencia de la tabla: {0}", ex.Message))
            Throw New Exception(String.Format("Error al verificar la existencia de la tabla: {0}", ex.Message))
        End Try
    End Function

End Class
End Namespace
