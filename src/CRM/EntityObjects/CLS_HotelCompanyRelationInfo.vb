Namespace CRM.EntityObjects
    ''' <summary>
    ''' One hotel-company relation of the CRM_RelHotel book, as
    ''' CRM.DataLayer.CLS_HotelCompanyRelationDAL reads and writes it.
    ''' </summary>
    Public Class CLS_HotelCompanyRelationInfo
        Public Property Id As Long
        Public Property HotelId As Integer
        Public Property CompanyId As Long
        Public Property CompanyCode As String = String.Empty
    End Class
End Namespace
