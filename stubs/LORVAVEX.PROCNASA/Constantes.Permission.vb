' Stand-in for the maker's PROCNASA library: the members of Constantes that the project's
' ABCP.DataLayer.CLS_Permission reads (table tca_permission of the Pass database, the grants of a
' permission to its users in tca_user_permission, SQL pieces and messages).

Partial Public Class Constantes

    Public Const FIELD_PERMISSION_ID As String = "ID"
    Public Const FIELD_PERMISSION_SYSTEM_ID As String = "SYSTEM_ID"
    Public Const FIELD_PERMISSION_INDEX As String = "PERMISSION_INDEX"
    Public Const FIELD_PERMISSION_DESCRIPTION As String = "DESCRIPTION"

    ''' <summary>{0} id column, {1} id.</summary>
    Public Const ScriptValueQuery1 As String = "SELECT * FROM tca_permission WHERE {0} = {1}"
    ''' <summary>{0} system column, {1} system id, {2} index column, {3} index.</summary>
    Public Const ScriptValueQuery2 As String = "SELECT * FROM tca_permission WHERE {0} = {1} AND {2} = {3}"

    ''' <summary>{0} system column, {1} system id, {2} index column, {3} index: the insert that follows runs only for a new pair.</summary>
    Public Const ScriptInsertHeader As String = "IF NOT EXISTS (SELECT 1 FROM tca_permission WHERE {0} = {1} AND {2} = {3})"
    ''' <summary>{0} index column, {1} description column, {2} system column.</summary>
    Public Const ScriptFieldValue1 As String = "INSERT INTO tca_permission ({0}, {1}, {2})"
    ''' <summary>{0} index, {1} description with its quotes doubled, {2} system id.</summary>
    Public Const ScriptFieldValue2 As String = "VALUES ({0}, '{1}', {2})"

    ''' <summary>{0} index column, {1} index.</summary>
    Public Const ScriptUpdateFirstField As String = "UPDATE tca_permission SET {0} = {1}"
    ''' <summary>{0} column, {1} text with its quotes doubled.</summary>
    Public Const ScriptFieldUpdateText As String = ", {0} = '{1}'"
    ''' <summary>{0} column, {1} number.</summary>
    Public Const ScriptFieldUpdate1 As String = ", {0} = {1}"
    ''' <summary>{0} id column, {1} id.</summary>
    Public Const ScriptFieldUpdate2 As String = " WHERE {0} = {1}"

    ''' <summary>{0} insert or update script, {1} ScriptOut or ScriptWhereCountRows.</summary>
    Public Const InsertScriptFormat As String = "{0}" & vbCrLf & "{1}"
    ''' <summary>The id the insert made (NULL when the pair already existed).</summary>
    Public Const ScriptOut As String = "SELECT SCOPE_IDENTITY()"
    ''' <summary>The rows the update changed.</summary>
    Public Const ScriptWhereCountRows As String = "SELECT @@ROWCOUNT"

    ''' <summary>{0} id column, {1} system column, {2} system id, {3} index column, {4} index: loads @PermissionId.</summary>
    Public Const SearchScriptFormat As String = "SELECT @PermissionId = {0} FROM tca_permission WHERE {1} = {2} AND {3} = {4}"
    ''' <summary>Opens the block that creates a missing permission.</summary>
    Public Const iNeqNullCondition As String = "IF @PermissionId IS NULL" & vbCrLf & "BEGIN"
    ''' <summary>Keeps the id the insert made.</summary>
    Public Const HackNewRowQuery As String = "SET @PermissionId = SCOPE_IDENTITY()"
    ''' <summary>Closes the block iNeqNullCondition opened.</summary>
    Public Const [ENDIF] As String = "END"
    ''' <summary>
    ''' {0} system id, {1} index: grants the permission to every user of tbl_USUARIO that lacks it.
    ''' Opens a block that the END after it closes.
    ''' </summary>
    Public Const InsertUserPermIfExists As String =
        "IF EXISTS (SELECT 1 FROM tca_permission WHERE SYSTEM_ID = {0} AND PERMISSION_INDEX = {1})" & vbCrLf &
        "BEGIN" & vbCrLf &
        "INSERT INTO tca_user_permission (USER_ID, PERMISSION_ID)" & vbCrLf &
        "SELECT u.ID, p.ID FROM tbl_USUARIO u INNER JOIN tca_permission p ON p.SYSTEM_ID = {0} AND p.PERMISSION_INDEX = {1}" & vbCrLf &
        "WHERE NOT EXISTS (SELECT 1 FROM tca_user_permission up WHERE up.USER_ID = u.ID AND up.PERMISSION_ID = p.ID)"

    Public Const MessageObjectNullOrEmpty As String = "El objeto de permiso no puede ser nulo."
    Public Const MessageGetEntityObjectError As String = "Error al obtener el permiso: {0}"
    Public Const MessageGetInsertScriptError As String = "Error al generar el script de inserción del permiso: {0}"
    Public Const MessageGetUpdateScriptError As String = "Error al generar el script de actualización del permiso: {0}"
    Public Const MessaqeInsertError As String = "Error al insertar el permiso: {0}"
    Public Const MessaqeUpdateError As String = "Error al actualizar el permiso: {0}"
    Public Const MessageCreatePermissionError As String = "Error al crear el permiso del sistema: {0}"

End Class
