Namespace eBOOK.EntityObjects
    ''' <summary>
    ''' A help table's descriptor (TAB_EST_DESC): the table its values come from, its key and up to
    ''' five more columns with their headers. CLS_TAB_EST and CLS_HELP read and write it.
    ''' </summary>
    Public Class CLS_TabEstInfo
        Public Enum eStatus
            Activo
            Inactivo
            [True] = Activo
        End Enum

        Public Property Id As Integer
        Public Property Code As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property TableName As String = String.Empty
        Public Property Field1 As String = String.Empty
        Public Property Field2 As String = String.Empty
        Public Property Field3 As String = String.Empty
        Public Property Field4 As String = String.Empty
        Public Property Field5 As String = String.Empty
        Public Property Field6 As String = String.Empty
        Public Property Header1 As String = String.Empty
        Public Property Header2 As String = String.Empty
        Public Property Header3 As String = String.Empty
        Public Property Header4 As String = String.Empty
        Public Property Header5 As String = String.Empty
        Public Property Header6 As String = String.Empty
        Public Property MultipleBookId As Integer
        Public Property FilterId As Integer
        Public Property Status As eStatus = eStatus.Activo
    End Class
End Namespace
