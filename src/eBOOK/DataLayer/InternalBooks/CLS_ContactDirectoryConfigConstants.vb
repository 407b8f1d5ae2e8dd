Namespace eBOOK.DataLayer.InternalBooks
    ''' <summary>Book and columns of the contact-directory configurations (CLS_ContactDirectoryConfigDAL).</summary>
    Public Module CLS_ContactDirectoryConfigConstants
        ''' <summary>
        ''' The value is taken from CLS_ContactDirectoryConfigDAL.BookName, so this module and the
        ''' DAL always name the same book. That member must stay a String constant for this Const to
        ''' compile.
        ''' </summary>
        Public Const BookName As String = CLS_ContactDirectoryConfigDAL.BookName
        Public Const CONTACT_DIRECTORY_CONFIG_ID As String = "Id"
        Public Const CONTACT_DIRECTORY_CONFIG_BOOK_ID As String = "BookId"
        Public Const CONTACT_DIRECTORY_CONFIG_CODE As String = "Code"
        Public Const CONTACT_DIRECTORY_CONFIG_NAME As String = "Name"
        Public Const CONTACT_DIRECTORY_CONFIG_DESCRIPTION As String = "Description"
        Public Const CONTACT_DIRECTORY_CONFIG_IS_PUBLIC As String = "IsPublic"
    End Module
End Namespace
