Namespace Welravia.EntityObjects
    ''' <summary>
    ''' One MODULE_VARIABLES row, as Welravia.DataLayer.CLS_ModuleVariablesDAL reads and writes it.
    ''' </summary>
    Public Class CLS_ModuleVariablesInfo
        Public Property ModuleName As String = String.Empty
        Public Property VariableName As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Type As String = String.Empty
        Public Property CreateDate As Date
        Public Property Mode As String = String.Empty
    End Class
End Namespace
