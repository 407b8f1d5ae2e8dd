Namespace eBOOK.EntityObjects.DefaultBooks
    ''' <summary>
    ''' One end-user employee (book eEmployeeUser), as DataLayer.DefaultBooks.CLS_EndUserEmployeeDAL
    ''' reads and writes it.
    ''' </summary>
    Public Class CLS_EmployeeUserInfo
        Public Property Id As Integer
        ''' <summary>
        ''' ClientId, StateId and AdminUser are Integers that start at 0; AdminUser is a number, not
        ''' a Boolean.
        ''' </summary>
        Public Property ClientId As Integer
        Public Property StateId As Integer
        Public Property AdminUser As Integer
        ''' <summary>
        ''' IsActive and IsWhoDecides start False, so a new user is inactive and does not decide
        ''' until set.
        ''' </summary>
        Public Property IsActive As Boolean
        Public Property IsWhoDecides As Boolean
        ''' <summary>
        ''' Every text from City to Notas starts as String.Empty, so none is Nothing on a new
        ''' instance.
        ''' </summary>
        Public Property City As String = String.Empty
        Public Property RFC As String = String.Empty
        Public Property NumEmpleado As String = String.Empty
        Public Property District As String = String.Empty
        Public Property Email As String = String.Empty
        Public Property Extension As String = String.Empty
        Public Property Fax As String = String.Empty
        Public Property FaxExtension As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Password As String = String.Empty
        Public Property Position As String = String.Empty
        Public Property PostCode As String = String.Empty
        Public Property Street As String = String.Empty
        Public Property Telephone As String = String.Empty
        Public Property Telephone2 As String = String.Empty
        Public Property UserName As String = String.Empty
        Public Property DirectoryCode As String = String.Empty
        Public Property Empresa As String = String.Empty
        Public Property Notas As String = String.Empty
    End Class
End Namespace
