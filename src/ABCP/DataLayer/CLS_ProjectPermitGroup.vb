Imports LORVAVEX.PROCNASA
Namespace ABCP.DataLayer
''' <summary>
''' Clase para manejar las operaciones sobre la tabla tca_Permiso_Project
''' </summary>
Public Class CLS_ProjectPermitGroup

    ''' <summary>
    '''Cadena de conexion a la base de datos
    ''' </summary>
    Public Property ConnectionString As String

    ''' <summary>
    ''' Constructor de la clase
    ''' </summary>
    Public Sub New()
        ' ConnectionString is set only when DbMinetraServer is configured, and otherwise stays
        ' Nothing.
        If PROCNASA.GLOBAL.CONFIG_CORP IsNot Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG_CORP.DbMinetraServer) Then ConnectionString = PROCNASA.GLOBAL.CONFIG_CORP.DbMinetraConnectionString
    End Sub

    ''' <summary>
    ''' Obtiene los permisos de un grupo
    ''' </summary>
    ''' <param name="GroupCode">Identificador del grupo</param>
    ''' <returns>Hashtable con los permisos y su estado</returns>
    Public Function GetProjectPermissions(ByVal GroupCode As String) As Hashtable
        Dim Permissions As New Hashtable
        Dim Data As DataTable

        Data = DataAccess.SqlHelper.ExecuteDatatable(String.Format(GetProjectPermitionsByGroupPattern, Replace(GroupCode, "'", "''")), ConnectionString)

        If Data IsNot Nothing Then
            If Data.Rows.Count > 0 Then
                For Each dr As DataRow In Data.Rows
                    ' A repeated custom-permit value makes Hashtable.Add throw, and a NULL enabled
                    ' flag is stored as False. There is no Try here, so errors reach the caller
                    ' unwrapped.
                    Permissions.Add(dr(CUSTOM_PERMIT_COL), If(Not IsDBNull(dr(ENABLED_COL)), dr(ENABLED_COL), False))
                Next
            End If
        End If

        Return Permissions
    End Function

    ''' <summary>
    ''' With no As clause, the Hashtable is returned typed as Object.
    ''' </summary>
    Public Function GetPermissionsByProject(ByVal ProjectKey As String)
        Dim Permissions As New Hashtable
        Dim Data As DataTable

        Try
            Data = DataAccess.SqlHelper.ExecuteDatatable(String.Format(GetProjectPermitionsByProject, Replace(ProjectKey, "'", "''")), ConnectionString)

            If Data IsNot Nothing Then
                If Data.Rows.Count > 0 Then
                    For Each dr As DataRow In Data.Rows
                        ' Entries are keyed by permit index, and a repeated index throws.
                        Permissions.Add(dr(PERMIT_INDEX_COL), If(Not IsDBNull(dr(ENABLED_COL)), dr(ENABLED_COL), False))
                    Next
                End If
            End If
        Catch ex As Exception
            ' Errors are rethrown with only the formatted message, and the original exception type
            ' is lost.
            Throw New Exception(String.Format(MessageGetProjectPermissionsError, ex.Message))
        End Try

        Return Permissions
    End Function
End Class

End Namespace
