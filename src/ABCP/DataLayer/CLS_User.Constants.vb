Namespace ABCP.DataLayer
    ''' <summary>
    ''' Table tbl_USUARIO of the Pass database: its column names and the SQL pieces CLS_User formats.
    ''' </summary>
    Partial Class CLS_User

        Private Const FieldId As String = "ID"
        Private Const FieldChiefId As String = "ID_JEFE"
        Private Const FieldCode As String = "CODIGO"
        Private Const FieldDays As String = "DIAS"
        Private Const FieldEmail As String = "EMAIL"
        Private Const FieldInitialDay As String = "DIA_INICIAL"
        Private Const FieldFinalDay As String = "DIA_FINAL"
        Private Const FieldInitialHour As String = "HORA_INICIAL"
        Private Const FieldFinalHour As String = "HORA_FINAL"
        Private Const FieldInitials As String = "INICIALES"
        Private Const FieldLevel As String = "NIVEL"
        Private Const FieldLogin As String = "LOGIN"
        Private Const FieldName As String = "NOMBRE"
        Private Const FieldPassword As String = "PASSWORD"
        Private Const FieldPositionId As String = "ID_PUESTO"
        Private Const FieldUseMail As String = "USA_CORREO"

        ''' <summary>{0} user id.</summary>
        Private Const SelectById As String = "SELECT * FROM tbl_USUARIO WHERE ID = {0}"
        ''' <summary>{0} column, {1} text with its quotes doubled.</summary>
        Private Const SelectBy As String = "SELECT * FROM tbl_USUARIO WHERE {0} = '{1}'"
        ''' <summary>{0} the conditions of the WHERE clause.</summary>
        Private Const SelectFindBy As String = "SELECT * FROM tbl_USUARIO WHERE {0}"
        Private Const selectHelpList As String = "SELECT ID, LOGIN, INICIALES, NOMBRE FROM tbl_USUARIO ORDER BY NOMBRE"

        ''' <summary>{0}..{2} column names.</summary>
        Private Const Insert_p1 As String = "INSERT INTO tbl_USUARIO ({0},{1},{2},"
        Private Const Insert_p2 As String = "{0},{1},{2},"
        Private Const Insert_p3 As String = "{0},{1},{2})"
        ''' <summary>{0} number, {1} and {2} texts.</summary>
        Private Const Insert_v1 As String = " VALUES ({0},'{1}','{2}',"
        ''' <summary>{0} text, {1} number, {2} date text.</summary>
        Private Const Insert_v2 As String = "'{0}',{1},'{2}',"
        ''' <summary>{0} number, {1} and {2} texts.</summary>
        Private Const Insert_v3 As String = "{0},'{1}','{2}',"
        ''' <summary>{0} encoded password, {1} number, {2} 0 or 1.</summary>
        Private Const Insert_v4 As String = "'{0}',{1},{2})"

        ''' <summary>{0} column, {1} number.</summary>
        Private Const Update_F As String = "UPDATE tbl_USUARIO SET {0} = {1}"
        ''' <summary>{0} column, {1} text.</summary>
        Private Const Update_t As String = ", {0} = '{1}'"
        ''' <summary>{0} column, {1} number.</summary>
        Private Const Update_n As String = ", {0} = {1}"
        ''' <summary>{0} column, {1} 0 or 1.</summary>
        Private Const Update_l As String = ", {0} = {1}"
        ''' <summary>{0} id column, {1} id.</summary>
        Private Const Update_w As String = " WHERE {0} = {1}"

        ''' <summary>{0} insert script; returns the new id.</summary>
        Private Const GetXML As String = "{0}; SELECT SCOPE_IDENTITY()"
        ''' <summary>{0} update script; returns the rows updated.</summary>
        Private Const GetXMLUpdate As String = "{0}; SELECT @@ROWCOUNT"

        Private Const opAnd As String = " AND "
        ''' <summary>{0} column, {1} number.</summary>
        Private Const FindInt As String = "{0} = {1}"
        ''' <summary>{0} column, {1} text with its quotes doubled.</summary>
        Private Const Find As String = "{0} = '{1}'"

        Private Const ErrorSelect As String = "CLS_User: error al leer el usuario. {0}"
        Private Const ErrorInsert As String = "CLS_User: error al generar el script de inserción. {0}"
        Private Const ErrorUpdate As String = "CLS_User: error al generar el script de actualización. {0}"
        Private Const ErrorInsertRow As String = "CLS_User: error al insertar el usuario. {0}"
        Private Const ErrorUpdateRow As String = "CLS_User: error al actualizar el usuario. {0}"
        Private Const ErrorSearch As String = "CLS_User: error al buscar usuarios. {0}"
        Private Const ErrorHelpList As String = "CLS_User: error al leer la lista de ayuda de usuarios. {0}"
        Private Const ErrorNullEntity As String = "El objeto usuario no puede ser nulo."

    End Class
End Namespace
