Namespace eBOOK.DataLayer.DefaultBooks
    Partial Public Class CLS_EndUserEmployeeDAL
        ''' <summary>Columns of the end-user employee book (eEmployeeUser).</summary>
        Public NotInheritable Class FieldNames
            ''' <summary>
            ''' "Id" is also in Functions.DocumentIdFields, so when this book's header table has a
            ''' non-computed Id column, SetDocumentId writes the new NUM_DOC into it after
            ''' InsertinBook if the column was left NULL.
            ''' </summary>
            Public Const Id As String = "Id"
            ''' <summary>
            ''' CLS_EndUserDAL.FieldNames.ClientId is defined as this constant, so changing the
            ''' value here changes that column name too.
            ''' </summary>
            Public Const ClientId As String = "ClientId"
            Public Const StateId As String = "StateId"
            Public Const IsActive As String = "IsActive"
            Public Const IsWhoDecides As String = "IsWhoDecides"
            Public Const City As String = "City"
            Public Const District As String = "District"
            Public Const Email As String = "Email"
            Public Const Extension As String = "Extension"
            Public Const Fax As String = "Fax"
            Public Const FaxExtension As String = "FaxExtension"
            Public Const Name As String = "Name"
            Public Const NumEmpleado As String = "NumEmpleado"
            Public Const Password As String = "Password"
            Public Const Position As String = "Position"
            Public Const PostCode As String = "PostCode"
            Public Const Street As String = "Street"
            Public Const Telephone As String = "Telephone"
            Public Const Telephone2 As String = "Telephone2"
            Public Const UserName As String = "UserName"

            ''' <summary>
            ''' With a private constructor and only constants, callers reach this class only through
            ''' its names, never through an instance.
            ''' </summary>
            Private Sub New()
            End Sub
        End Class
    End Class
End Namespace
