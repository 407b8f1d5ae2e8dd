Namespace ABCP.DataLayer
    ''' <summary>
    ''' Table of the corporate super-users in the DbMinetra database: its name, column names and
    ''' select list, which CLS_SuperUser reads unqualified.
    ''' </summary>
    Partial Public Class CLS_SuperUser
        Public Const TABLE_MinetraSuperUsers As String = "MINETRA_SUPERUSERS"

        Public Const SUPERUSER_Id As String = "ID"
        Public Const SUPERUSER_ChiefId As String = "ID_JEFE"
        Public Const SUPERUSER_Code As String = "CODIGO"
        Public Const SUPERUSER_Days As String = "DIAS"
        Public Const SUPERUSER_Email As String = "EMAIL"
        Public Const SUPERUSER_InitialDay As String = "DIA_INICIAL"
        Public Const SUPERUSER_FinalDay As String = "DIA_FINAL"
        Public Const SUPERUSER_InitialHour As String = "HORA_INICIAL"
        Public Const SUPERUSER_FinalHour As String = "HORA_FINAL"
        Public Const SUPERUSER_Initials As String = "INICIALES"
        Public Const SUPERUSER_Level As String = "NIVEL"
        Public Const SUPERUSER_Login As String = "LOGIN"
        Public Const SUPERUSER_Name As String = "NOMBRE"
        Public Const SUPERUSER_Password As String = "PASSWORD"
        Public Const SUPERUSER_PositionId As String = "ID_PUESTO"
        Public Const SUPERUSER_UseMail As String = "USA_CORREO"
        Public Const SUPERUSER_Phone As String = "TELEFONO"
        Public Const SUPERUSER_Fit As String = "FIT"

        ''' <summary>Column of the licence serial, in the super-users table and in OS_LOGS_FITCHECK.</summary>
        Public Const COMPANY_LicenseSerial As String = "LICENSE_SERIAL"

        ''' <summary>Value written to SUPERUSER_Fit.</summary>
        Public Const FIT_DEFAULT As String = "0"

        ''' <summary>The columns FindBy selects: every one GetEntityObject reads.</summary>
        Public Const FIELDS_SuperUsers As String = "ID, ID_JEFE, CODIGO, DIAS, EMAIL, DIA_INICIAL, DIA_FINAL, HORA_INICIAL, HORA_FINAL, INICIALES, NIVEL, LOGIN, NOMBRE, PASSWORD, ID_PUESTO, USA_CORREO, TELEFONO"
    End Class
End Namespace
