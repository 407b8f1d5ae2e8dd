Namespace ABCP.DataLayer
    ''' <summary>
    ''' Table tca_Permiso_Project of the DbMinetra database (custom permits per group and per
    ''' project): its column names and the selects CLS_ProjectPermitGroup formats.
    ''' </summary>
    Partial Class CLS_ProjectPermitGroup

        Private Const CUSTOM_PERMIT_COL As String = "Permiso_Custom"
        Private Const PERMIT_INDEX_COL As String = "Indice_Custom"
        Private Const ENABLED_COL As String = "Activo"

        ''' <summary>{0} group code with its quotes doubled.</summary>
        Private Const GetProjectPermitionsByGroupPattern As String = "SELECT Permiso_Custom, Activo FROM tca_Permiso_Project WHERE Clave_Grupo = '{0}'"
        ''' <summary>{0} project key with its quotes doubled.</summary>
        Private Const GetProjectPermitionsByProject As String = "SELECT Indice_Custom, Activo FROM tca_Permiso_Project WHERE Clave_Proyecto = '{0}'"

        Private Const MessageGetProjectPermissionsError As String = "CLS_ProjectPermitGroup: error al leer los permisos del proyecto. {0}"

    End Class
End Namespace
