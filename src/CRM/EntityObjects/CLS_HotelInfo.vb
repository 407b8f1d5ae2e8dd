Namespace CRM.EntityObjects
    ''' <summary>
    ''' One hotel of the CRM_Hotels book, as CRM.DataLayer.CLS_HotelDAL reads and writes it. The String
    ''' members start empty because FindBy compares them, trimmed, with a new instance's.
    ''' </summary>
    Public Class CLS_HotelInfo
        Public Property Id As Long
        Public Property Code As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Server As String = String.Empty
        Public Property Port As Integer
        Public Property StatType As Char
        Public Property EmailHotelAdministrator As String = String.Empty
    End Class
End Namespace
