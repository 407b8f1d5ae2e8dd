Namespace ABCP.EntityObjects
    ''' <summary>
    ''' One registered system, as ABCP.DataLayer.CLS_System reads and writes it.
    ''' </summary>
    Public Class CLS_SystemInfo
        ''' <summary>The table (EntityClass) and its column names, joined into CLS_System's SQL.</summary>
        Public NotInheritable Class Attributes
            Public Const EntityClass As String = "tca_system"
            Public Const Id As String = "ID"
            Public Const Code As String = "CODE"
            Public Const Description As String = "DESCRIPTION"
            Public Const WorkingPath As String = "WORKINGPATH"
        End Class

        Public Property Id As Integer
        Public Property Code As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property WorkingPath As String = String.Empty
    End Class
End Namespace
