Namespace eBOOK.DataLayer.DefaultBooks
    ''' <summary>
    ''' Columns of the end-user books that the end-user employee book (CLS_EndUserEmployeeDAL)
    ''' carries too.
    ''' </summary>
    Public NotInheritable Class CLS_EndUserDAL
        Public NotInheritable Class FieldNames
            Public Const ClientId As String = CLS_EndUserEmployeeDAL.FieldNames.ClientId
            Public Const Empresa As String = "Empresa"
            Public Const Notas As String = "Notas"
            Public Const AdminUser As String = "AdminUser"

            Private Sub New()
            End Sub
        End Class

        Private Sub New()
        End Sub
    End Class

    ''' <summary>Column of the directory an end user belongs to.</summary>
    Public NotInheritable Class CLS_Directorio
        Public NotInheritable Class FieldNames
            Public Const DirectoryCode As String = "DirectoryCode"

            Private Sub New()
            End Sub
        End Class

        Private Sub New()
        End Sub
    End Class

    ''' <summary>Book of the end users' companies (ClientId, CompanyName).</summary>
    Public NotInheritable Class CLS_EndUserCompanyDAL
        Public Const BookName As String = "eEndUserCompany"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>The states book under the name CLS_EndUserEmployeeDAL's report gives it.</summary>
    Public NotInheritable Class CLS_EstadosDAL
        Public Const BookName As String = State.BookName

        Private Sub New()
        End Sub
    End Class

    ''' <summary>The countries book under the name CLS_EndUserEmployeeDAL's report gives it.</summary>
    Public NotInheritable Class CLS_PaisesDAL
        Public Const BookName As String = Country.BookName

        Private Sub New()
        End Sub
    End Class
End Namespace
