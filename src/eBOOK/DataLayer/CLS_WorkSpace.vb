Imports LORVAVEX.PROCNASA
Imports System.Data.SqlClient
Imports System.Text

Namespace eBOOK.DataLayer
''' <summary>
''' Clase para el manejo de Workspaces
''' </summary>
Public Class CLS_WorkSpace
    Inherits CLS_CONF_REPORTES


    ''' <summary>Recrea la tabla dada</summary>
    ''' <param name="SqlStatement"></param>
    ''' <param name="TableName"></param>
    Public Shared Sub ReBuildTable(ByVal SqlStatement As String, ByVal TableName As String)

        ' Recreates the table through BuildTable, then runs SP_Table_Structure and
        ' SP_Update_Structure on it, passing the user's initials to the second. Any failure is
        ' rethrown as a plain Exception that carries only the message text.
        Try
            BuildTable(SqlStatement, TableName)

            ' Obtener la Estructura Físicas antes de modificar
            DataAccess.SqlHelper.ExecuteNonQuery("EXEC SP_Table_Structure '" & Replace(TableName, "'", "''") & "'", [GLOBAL].CONFIG.SystemConnectionString, 90)
            ' Runs after BuildTable, so the procedures see the freshly created columns.
            DataAccess.SqlHelper.ExecuteNonQuery("EXEC SP_Update_Structure '" & Replace(TableName, "'", "''") & "', N'" & Replace([GLOBAL].gUsuario.Iniciales, "'", "''") & "'", [GLOBAL].CONFIG.SystemConnectionString, 90)

        Catch ex As Exception
            Dim strMsg As String
            strMsg = "Ocurrió el siguiente error: " & ex.Message
            Console.WriteLine(strMsg)
            Throw New Exception(strMsg)
        End Try
    End Sub

    ''' <summary>Construye una tabla</summary>
    ''' <param name="SqlStatement"></param>
    ''' <param name="TableName"></param>
    Public Shared Sub BuildTable(ByVal SqlStatement As String, ByVal TableName As String)
        Dim SBuffer As StringBuilder
        Dim drTable As SqlDataReader

        Try
            ' Drops the table if it exists, then builds it from the query with an extra leading Id
            ' column. The whole statement is upper-cased first, string literals included. For
            ' example, "select a, b from x" becomes "SELECT 0 AS Id, Q.* INTO T FROM (SELECT A, B
            ' FROM X) Q;". If the statement contains no SELECT, InStr gives 0 and Mid receives
            ' length -1, which throws.
            SBuffer = New StringBuilder()
            ' Eliminar la tabla si existe
            SBuffer.AppendLine("IF OBJECT_ID('" & Replace(TableName, "'", "''") & "', 'U') IS NOT NULL DROP TABLE " & TableName & ";")
            ' Crear la tabla: una columna Id seguida de las columnas de la consulta; lo que
            ' precede al primer "SELECT" (p. ej. un WITH) queda delante
            SBuffer.AppendLine(Mid(SqlStatement.Trim.ToUpper, 1, InStr(SqlStatement.Trim.ToUpper, "SELECT") - 1) & "SELECT 0 AS Id, Q.* INTO " & TableName & " FROM (" & Mid(SqlStatement.Trim.ToUpper, InStr(SqlStatement.Trim.ToUpper, "SELECT")) & ") Q;")

            DataAccess.SqlHelper.ExecuteNonQuery(SBuffer.ToString, [GLOBAL].CONFIG.SystemConnectionString, 90)

            SBuffer = New StringBuilder("Select * FROM " & TableName & " ")
            ' The row is read only to reach the column names. Column 0 is the Id added above.
            drTable = DataAccess.SqlHelper.ExecuteReader(SBuffer.ToString, [GLOBAL].CONFIG.SystemConnectionString)

            ' Only runs when the new table has at least one row. An empty result leaves the Id
            ' column in place.
            If drTable.Read() Then
                ' Registers the Id column, marks its ConfigReportsColumns format as 'S', then
                ' drops it from the table and deletes its ConfigReportsColumns rows. The same
                ' column name is used throughout.
                DataAccess.SqlHelper.ExecuteNonQuery("EXEC SP_Table_Structure '" & Replace(TableName, "'", "''") & "', N'" & Replace(drTable.GetName(0), "'", "''") & "'", [GLOBAL].CONFIG.SystemConnectionString)
                DataAccess.SqlHelper.ExecuteNonQuery("EXEC SP_Update_Structure '" & Replace(TableName, "'", "''") & "' , '" & Replace(drTable.GetName(0), "'", "''") & "' update ConfigReportsColumns set format =  'S' where column_Name = '" & Replace(drTable.GetName(0), "'", "''") & "'", [GLOBAL].CONFIG.SystemConnectionString)
                'Elimina la primera columna COLUMNA Id
                DataAccess.SqlHelper.ExecuteNonQuery("alter table " & TableName & " drop column " & drTable.GetName(0) & " delete ConfigReportsColumns where column_Name = '" & Replace(drTable.GetName(0), "'", "''") & "'", [GLOBAL].CONFIG.SystemConnectionString)
            End If
            drTable.Close()
        Catch ex As Exception
            Dim strMsg As String
            strMsg = "Ocurrió el siguiente error: " & ex.Message
            Console.WriteLine(strMsg)
            Throw New Exception(strMsg)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the Descripción values of the Gen_Maestro rows whose n is '6' or 'F'. Errors are
    ''' rethrown with the message only.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable
        Dim ltHelpTable As DataTable

        Try
            ltHelpTable = DataAccess.SqlHelper.ExecuteDatatable("select Descripción from Gen_Maestro where n in ('6','F')", [GLOBAL].CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("Ocurrió el siguiente error: {0}", ex.Message)
            Console.WriteLine(strMsg)
            Throw New Exception(strMsg)
        End Try

        Return ltHelpTable
    End Function

    ''' <summary>
    ''' Lists every workspace's ID and WorkSpaceName from gen_WS_Name. Errors are rethrown with the
    ''' message only.
    ''' </summary>
    Public Shared Function GetWorkSpacesAvailable() As DataTable
        Dim ltWorkspaces As DataTable

        Try
            ltWorkspaces = DataAccess.SqlHelper.ExecuteDatatable("Select ID,WorkSpaceName from gen_WS_Name", [GLOBAL].CONFIG.SystemConnectionString)

        Catch ex As Exception
            Dim strMsg As String
            strMsg = String.Format("Ocurrió el siguiente error: {0}", ex.Message)
            Console.WriteLine(strMsg)
            Throw New Exception(strMsg)
        End Try

        Return ltWorkspaces
    End Function

End Class

End Namespace
