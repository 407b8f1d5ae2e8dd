Namespace eBOOK.EntityObjects
    ''' <summary>
    ''' Names of reserved fields: the audit columns (LoggedOn, Creator) and the short output texts a
    ''' list is ordered by. The MAESTRA registry names a book's tables under the audit columns' names.
    ''' </summary>
    Public NotInheritable Class ReservedField
        Public Const LoggedOn As String = "LoggedOn"
        Public Const Creator As String = "Creator"
        Public Const ShortOutputText As String = "ShortOutputText"
        Public Const SecondaryShortOutputText As String = "SecondaryShortOutputText"
        Public Const ThirdShortOutputText As String = "ThirdShortOutputText"
    End Class
End Namespace
