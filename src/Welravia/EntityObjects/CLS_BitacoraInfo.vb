Namespace Welravia.EntityObjects
    ''' <summary>
    ''' One tbl_BITACORA entry, as Welravia.DataLayer.CLS_Bitacora reads and writes it.
    ''' </summary>
    Public Class CLS_BitacoraInfo
        Public Enum eType As Integer
            Access = 1
        End Enum

        Public Property Id As Integer
        Public Property CreationDate As Date
        Public Property LogType As eType
        Public Property Message As String = String.Empty
        Public Property Station As String = String.Empty
        Public Property UserId As Integer
    End Class
End Namespace
