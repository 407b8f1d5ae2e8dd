Namespace CHK_NET.DataLayer
    ''' <summary>Fixed keys CLS_Project stores data under.</summary>
    Public NotInheritable Class Constraints
        ''' <summary>Program section (FileAttach.ProgramSec) of the default print logo.</summary>
        Public Const LogoFileProgramSec As String = "LOGO_PRINT"
    End Class
End Namespace
