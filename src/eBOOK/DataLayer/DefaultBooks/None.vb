Namespace eBOOK.DataLayer.DefaultBooks
    ''' <summary>
    ''' Keys (book names) of the default books that have no data class of their own, for
    ''' Functions.GetHeaderTableName.
    ''' </summary>
    Public NotInheritable Class None
        Public Const Activity As String = "eActivity"
        Public Const Status As String = "eStatus"
        Public Const Company As String = "eCompany"
        Public Const CompanyContact As String = "eCompanyContact"
        Public Const Person As String = "ePerson"
        Public Const Contact As String = "eContact"

        Private Sub New()
        End Sub
    End Class
End Namespace
