Imports Oracle.ManagedDataAccess.Client
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA

''' <summary>
''' Base for objects running parameterized SQL Server commands. Each call opens and closes its own
''' connection.
''' </summary>
Public Class CLS_BaseDataObject
    ''' <summary>
    ''' Without a configured system connection string, ConnectionString stays Nothing and opening
    ''' the connection fails until a caller sets it.
    ''' </summary>
    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing Then
            If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = [GLOBAL].CONFIG.SystemConnectionString.ToString
            End If
        End If
    End Sub
    Public Property ConnectionString As String
    ''' <summary>
    ''' Ejecuta una sentecia sql y devuelve el numero de filas afectadas
    ''' </summary>
    ''' <param name="CommandText">Sentencia SQL</param>
    ''' <param name="ParamNames">Nombre de los parametros</param>
    ''' <param name="ParamValues">Valores de los parametros</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteNonQuery(ByVal CommandText As String, ByVal ParamNames() As String, ByVal ParamValues() As Object) As Integer
        Dim Result As Integer
        Using db = New SqlConnection(ConnectionString)
            db.Open()
            Using comm = New SqlCommand(CommandText, db)
                ' 120 seconds for non-query and scalar commands; ExecuteDatatable allows longer.
                comm.CommandTimeout = 120
                If ParamNames IsNot Nothing Then
                    SetParams(comm, ParamNames, ParamValues)
                End If
                Result = comm.ExecuteNonQuery
            End Using
            db.Close()
        End Using
        Return Result
    End Function
    ''' <summary>
    ''' Ejecuta una sentecia sql y devuelve el primer valor de la primera fila si la sentecia devuelve un conjunto de datos
    ''' </summary>
    ''' <param name="CommandText">Sentencia SQL</param>
    ''' <param name="ParamNames">Nombre de los parametros</param>
    ''' <param name="ParamValues">Valores de los parametros</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteScalar(ByVal CommandText As String, ByVal ParamNames() As String, ByVal ParamValues() As Object) As Object
        Dim Result As Object
        Using db = New SqlConnection(ConnectionString)
            db.Open()
            Using comm = New SqlCommand(CommandText, db)
                comm.CommandTimeout = 120
                If ParamNames IsNot Nothing Then
                    SetParams(comm, ParamNames, ParamValues)
                End If
                ' Nothing when the command returns no rows; DBNull.Value when the first column of
                ' the first row is NULL.
                Result = comm.ExecuteScalar
            End Using
            db.Close()
        End Using
        Return Result
    End Function
    ''' <summary>
    ''' Ejecuta una sentecia sql y devuelve un DataTable
    ''' </summary>
    ''' <param name="CommandText">Sentencia SQL</param>
    ''' <param name="ParamNames">Nombre de los parametros</param>
    ''' <param name="ParamValues">Valores de los parametros</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecuteDatatable(ByVal CommandText As String, ByVal ParamNames() As String, ByVal ParamValues() As Object) As DataTable
        ' Always returns a table, empty when the query returns no rows.
        Dim dt As DataTable = New DataTable
        Using db = New SqlConnection(ConnectionString)
            db.Open()
            Using comm = New SqlCommand(CommandText, db)
                ' 8 * 60 = 480 seconds, four times the other commands' limit.
                comm.CommandTimeout = 8 * 60
                If ParamNames IsNot Nothing Then
                    SetParams(comm, ParamNames, ParamValues)
                End If
                Using da = New SqlDataAdapter(comm)
                    da.Fill(dt)
                End Using
            End Using
            db.Close()
        End Using
        Return dt
    End Function
    Private Sub SetParams(ByVal comm As SqlCommand, ByVal names() As String, ByVal values() As Object)
        ' Names and values are paired by index. When the lengths differ, no parameter is added,
        ' and values must not be Nothing here. Pass DBNull.Value rather than Nothing for SQL NULL.
        If names.Length = values.Length Then
            For idx As Integer = 0 To names.Length - 1
                comm.Parameters.AddWithValue(names(idx), values(idx))
            Next
        End If
    End Sub
End Class
