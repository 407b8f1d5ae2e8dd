Namespace CHK_NET.EntityObjects
    ''' <summary>
    ''' One project of the DbMinetra registry (table Proyecto), as CHK_NET.DataLayer.CLS_Project
    ''' reads it: the databases of its modules with their servers and logins.
    ''' </summary>
    Public Class CLS_ProjectInfo
        Public Property Id As Integer
        Public Property Consecutivo As Integer
        Public Property CreationDate As Date
        Public Property ConfigurationName As String = String.Empty
        Public Property ProjectKey As String = String.Empty
        ''' <summary>
        ''' Each module has the same four members: database, password, server and user.
        ''' </summary>
        Public Property EbookDatabase As String = String.Empty
        Public Property EbookPassword As String = String.Empty
        Public Property EbookServer As String = String.Empty
        Public Property EbookUser As String = String.Empty
        Public Property PasswordDatabase As String = String.Empty
        Public Property PasswordPassword As String = String.Empty
        Public Property PasswordServer As String = String.Empty
        Public Property PasswordUser As String = String.Empty
        ''' <summary>
        ''' Welravia group, same four-member layout as Ebook and Password.
        ''' </summary>
        Public Property WelraviaDatabase As String = String.Empty
        Public Property WelraviaPassword As String = String.Empty
        Public Property WelraviaServer As String = String.Empty
        Public Property WelraviaUser As String = String.Empty
        ''' <summary>
        ''' Minetra group: RalriRabase takes the database slot, with password, server and user after
        ''' it.
        ''' </summary>
        Public Property RalriRabase As String = String.Empty
        Public Property MinetraPassword As String = String.Empty
        Public Property MinetraServer As String = String.Empty
        Public Property MinetraUser As String = String.Empty
        ''' <summary>
        ''' Text members start empty, so one that is never read stays "" rather than Nothing.
        ''' </summary>
        Public Property LicenseSerial As String = String.Empty
        Public Property LicenseObjectId As String = String.Empty
        Public Property Exe_Version As String = String.Empty
    End Class
End Namespace
