Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects
Imports LORVAVEX.PROCNASA
Namespace ABCP.DataLayer

''' <summary>
''' Clase para manejar las operaciones sobre la tabla tca_permission
''' </summary>
Public Class CLS_Permission
    ''' <summary>
    ''' Cadena de conexion a la base de datos.
    ''' </summary>
    Public Property ConnectionString As String = String.Empty

    ''' <summary>
    ''' Constructor de la clase
    ''' </summary>
    Public Sub New()
        ' If the global configuration is missing, ConnectionString stays empty, and callers must
        ' set it before any query runs.
        If LORVAVEX.PROCNASA.GLOBAL.CONFIG IsNot Nothing Then
            ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.PassConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Constructor sobrecargado de la clase
    ''' </summary>
    ''' <param name="ConnectionString"></param>
    Public Sub New(ConnectionString As String)
        Me.ConnectionString = ConnectionString
    End Sub

    ''' <summary>
    ''' Obtiene un objeto de tipo CLS_PermissionInfo inicializado a partir de un DataRow.
    ''' </summary>
    ''' <param name="Row">Fila con la informacion a inicializar</param>
    ''' <returns>Objeto con la informacion inicializada</returns>
    Public Function GetEntityObject(ByVal Row As DataRow) As CLS_PermissionInfo
        Dim RetValue As CLS_PermissionInfo = Nothing

        Try
            ' A Nothing row returns Nothing instead of throwing.
            If Not Row Is Nothing Then
                Dim Result As New CLS_PermissionInfo

                With Result
                    ' A NULL description becomes an empty string, because DBNull.ToString returns
                    ' String.Empty.
                    .Description = Row(Constantes.FIELD_PERMISSION_DESCRIPTION).ToString.Trim
                    ' Id has no DBNull check, so a NULL Id fails the conversion and is reported
                    ' through the wrapped error below.
                    .Id = Row(Constantes.FIELD_PERMISSION_ID)

                    ' When Index or SystemId is NULL, the property keeps its default value.
                    If Not IsDBNull(Row(Constantes.FIELD_PERMISSION_INDEX)) Then .Index = Row(Constantes.FIELD_PERMISSION_INDEX)

                    If Not IsDBNull(Row(Constantes.FIELD_PERMISSION_SYSTEM_ID)) Then .SystemId = Row(Constantes.FIELD_PERMISSION_SYSTEM_ID)
                End With

                RetValue = Result
            End If
        Catch ex As Exception
            ' Every failure is rethrown as a plain Exception carrying only the formatted message,
            ' so the original type and stack trace are lost.
            Dim ErrorMessage As String = String.Format(Constantes.MessageGetEntityObjectError, ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return RetValue
    End Function

    ''' <summary>
    ''' Obtiene un objeto de tipo CLS_PermissionInfo inicializado a partir de un valor de campo.
    ''' </summary>
    ''' <param name="Id">Valor del campo</param>
    ''' <returns>Objeto inicializado</returns>
    Public Function GetEntityObject(ByVal Id As Integer) As CLS_PermissionInfo
        Dim Result As CLS_PermissionInfo = Nothing
        Dim Table As DataTable

        Try
            ' Id is an Integer, so it reaches the query text as digits only.
            Table = DataAccess.SqlHelper.ExecuteDatatable(String.Format(Constantes.ScriptValueQuery1, Constantes.FIELD_PERMISSION_ID, Id), ConnectionString)

            If Not Table Is Nothing Then
                ' Only the first matching row is used, and no match returns Nothing.
                If Table.Rows.Count > 0 Then Result = GetEntityObject(Table.Rows(0))
            End If
        Catch ex As Exception
            Dim ErrorMessage As String = String.Format(Constantes.MessageGetEntityObjectError, ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Obtiene un objeto de tipo CLS_PermissionInfo inicializado a partir de un valor de campo.
    ''' </summary>
    ''' <param name="SystemId">Id del sistema</param>
    ''' <param name="Index">Indice del permiso</param>
    ''' <returns>Objeto inicializado</returns>
    Public Function GetEntityObject(ByVal SystemId As Integer, ByVal Index As Integer) As CLS_PermissionInfo
        Dim Result As CLS_PermissionInfo = Nothing
        Dim Table As DataTable

        Try
            ' The lookup is by the SystemId and Index pair, and again only the first row is used.
            Table = DataAccess.SqlHelper.ExecuteDatatable(String.Format(Constantes.ScriptValueQuery2, Constantes.FIELD_PERMISSION_SYSTEM_ID, SystemId, Constantes.FIELD_PERMISSION_INDEX, Index), ConnectionString)

            If Not Table Is Nothing Then
                If Table.Rows.Count > 0 Then Result = GetEntityObject(Table.Rows(0))
            End If
        Catch ex As Exception
            Dim ErrorMessage As String = String.Format(Constantes.MessageGetEntityObjectError, ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Construye y devuelve el script de sql necesario para insertar un registro de la tabla tca_permission.
    ''' </summary>
    ''' <param name="PermissionInfo">Objeto con la informacion a insertar</param>
    ''' <returns>Script necesario para hacer la insercion</returns>
    Public Function GetInsertScript(ByVal PermissionInfo As CLS_PermissionInfo) As String
        Dim Result As String

        Try
            If PermissionInfo IsNot Nothing Then
                Dim Builder As New StringBuilder

                ' The header and the values below use the same SystemId and Index, so both
                ' describe the same permission.
                Builder.AppendLine(String.Format(Constantes.ScriptInsertHeader, Constantes.FIELD_PERMISSION_SYSTEM_ID, PermissionInfo.SystemId, Constantes.FIELD_PERMISSION_INDEX, PermissionInfo.Index))
                Builder.AppendLine(String.Format(Constantes.ScriptFieldValue1, Constantes.FIELD_PERMISSION_INDEX, Constantes.FIELD_PERMISSION_DESCRIPTION, Constantes.FIELD_PERMISSION_SYSTEM_ID))
                ' Single quotes are doubled so the description stays inside its T-SQL literal, for
                ' example it's becomes it''s.
                Builder.Append(String.Format(Constantes.ScriptFieldValue2, PermissionInfo.Index, Replace(PermissionInfo.Description, "'", "''"), PermissionInfo.SystemId))

                Result = Builder.ToString
            Else
                ' This exception is caught just below, so the caller sees it wrapped in
                ' MessageGetInsertScriptError.
                Throw New Exception(Constantes.MessageObjectNullOrEmpty)
            End If
        Catch ex As Exception
            Dim ErrorMessage As String = String.Format(Constantes.MessageGetInsertScriptError, ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Construye y devuelve el script de sql necesario para actualizar un registro de la tabla tca_permission.
    ''' </summary>
    ''' <param name="PermissionInfo">Objeto con la informacion a actualizar</param>
    ''' <returns>Script necesario para hacer la actualizacion</returns>
    Public Function GetUpdateScript(ByVal PermissionInfo As CLS_PermissionInfo) As String
        Dim Result As String

        Try
            If Not PermissionInfo Is Nothing Then
                Dim Builder As New StringBuilder

                ' The fragments are concatenated with no separators, so each format constant must
                ' supply its own commas and keywords.
                Builder.Append(String.Format(Constantes.ScriptUpdateFirstField, Constantes.FIELD_PERMISSION_INDEX, PermissionInfo.Index))
                Builder.Append(String.Format(Constantes.ScriptFieldUpdateText, Constantes.FIELD_PERMISSION_DESCRIPTION, Replace(PermissionInfo.Description, "'", "''")))
                Builder.Append(String.Format(Constantes.ScriptFieldUpdate1, Constantes.FIELD_PERMISSION_SYSTEM_ID, PermissionInfo.SystemId))
                Builder.Append(String.Format(Constantes.ScriptFieldUpdate2, Constantes.FIELD_PERMISSION_ID, PermissionInfo.Id))

                Result = Builder.ToString
            Else
                Throw New Exception(Constantes.MessageObjectNullOrEmpty)
            End If
        Catch ex As Exception
            Dim ErrorMessage As String = String.Format(Constantes.MessageGetUpdateScriptError, ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Inserta un permiso en la base de datos.
    ''' </summary>
    ''' <param name="PermissionInfo">Objeto con la informacion a insertar.</param>
    ''' <returns>Identificador asignado al nuevo registro en la base de datos</returns>
    Public Function Insert(ByVal PermissionInfo As CLS_PermissionInfo) As Integer
        Dim Result As Integer

        Try
            If Not PermissionInfo Is Nothing Then
                ' The scalar returned by the combined script is converted implicitly to Integer.
                Result = DataAccess.SqlHelper.ExecuteScalar(String.Format(Constantes.InsertScriptFormat, GetInsertScript(PermissionInfo), Constantes.ScriptOut), ConnectionString)
            Else
                Throw New Exception(Constantes.MessageObjectNullOrEmpty)
            End If
        Catch ex As Exception
            Dim ErrorMessage As String = String.Format(Constantes.MessaqeInsertError, ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Actualiza un permiso en la base de datos.
    ''' </summary>
    ''' <param name="PermissionInfo">Objeto con la informacion a actualizar.</param>
    ''' <returns>Numero de filas afectadas por la actualizacion</returns>
    Public Function Update(ByVal PermissionInfo As CLS_PermissionInfo) As Integer
        Dim Result As Integer

        Try
            ' A Nothing PermissionInfo is rejected inside GetUpdateScript, so its message arrives
            ' wrapped twice, once by each method.
            Result = DataAccess.SqlHelper.ExecuteScalar(String.Format(Constantes.InsertScriptFormat, GetUpdateScript(PermissionInfo), Constantes.ScriptWhereCountRows), ConnectionString)
        Catch ex As Exception
            Dim ErrorMessage As String = String.Format(Constantes.MessaqeUpdateError, ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Crea un permiso particular para un sistema
    ''' </summary>
    ''' <param name="SystemId">Identificador del sistema</param>
    ''' <param name="Index">Indice del permiso</param>
    ''' <param name="Description">Descripcion del permiso</param>
    ''' <param name="UserDefault">¿Asignar el nuevo permiso por defecto a los usuarios?</param>
    ''' <returns>Identificador del permiso en caso de exito</returns>
    Public Function CreateSystemPermission(ByVal SystemId As Integer, ByVal Index As Integer, ByVal Description As String, ByVal UserDefault As Boolean) As Integer
        Dim Result As Integer

        Try
            ' Invalid arguments skip the database and return 0 without an exception. SystemId must
            ' be positive, while Index may be 0.
            If SystemId > 0 AndAlso Index >= 0 AndAlso Not String.IsNullOrEmpty(Description) Then
                Dim PermissionInfo As New CLS_PermissionInfo
                ' The whole creation runs as one batch in a single ExecuteScalar call, so the
                ' variables declared here are visible to every fragment appended below.
                Dim Script As New StringBuilder("DECLARE @PermissionId AS INTEGER, @UserId AS INTEGER")

                With PermissionInfo
                    .SystemId = SystemId
                    .Index = Index
                    .Description = Description
                End With

                With Script
                    .AppendLine()
                    .AppendLine(String.Format(Constantes.SearchScriptFormat, Constantes.FIELD_PERMISSION_ID, Constantes.FIELD_PERMISSION_SYSTEM_ID, SystemId, Constantes.FIELD_PERMISSION_INDEX, Index))
                    .AppendLine(Constantes.iNeqNullCondition)
                    .AppendLine(GetInsertScript(PermissionInfo))
                    .AppendLine(Constantes.HackNewRowQuery)

                    ' With UserDefault, the ENDIF fragment and the per-user insert go between the
                    ' new-row query and the final END. Without it, END follows the new-row query
                    ' directly.
                    If UserDefault Then
                        .AppendLine(Constantes.ENDIF)
                        .AppendLine(String.Format(Constantes.InsertUserPermIfExists, SystemId, Index))
                    End If

                    .AppendLine("END")
                    ' The returned value is whatever the batch left in @PermissionId.
                    ' SCOPE_IDENTITY here is only the column alias.
                    .AppendLine("select @PermissionId as SCOPE_IDENTITY")
                End With

                Result = DataAccess.SqlHelper.ExecuteScalar(Script.ToString, ConnectionString)
            End If
        Catch ex As Exception
            Dim ErrorMessage As String = String.Format(Constantes.MessageCreatePermissionError, ex.Message)
            Console.WriteLine(ErrorMessage)
            Throw New Exception(ErrorMessage)
        End Try

        Return Result
    End Function
End Class

End Namespace
