' Stand-in for the maker's PROCNASA library: WinApp.General.ConstantsFieldNames, names of the fields
' every book row has (CLS_MatriculaDal reads the id column by it).
Namespace WinApp.General

    Public NotInheritable Class ConstantsFieldNames
        ''' <summary>The row's id column.</summary>
        Public Const pId As String = "id"
    End Class

End Namespace
