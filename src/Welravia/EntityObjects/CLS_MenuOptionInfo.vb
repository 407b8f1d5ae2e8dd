Namespace Welravia.EntityObjects
    ''' <summary>
    ''' One screen or file behind a menu option (ENF_MENUS_OPCIONES), as Welravia.DataLayer.CLS_FILE01
    ''' reads and writes it. The String members start empty because FindBy compares them, trimmed, with
    ''' a new instance's.
    ''' </summary>
    Public Class CLS_MenuOptionInfo
        Public Property Id As Integer
        Public Property MenuId As Integer
        Public Property ItemType As Integer
        Public Property FileFullPath As String = String.Empty
        Public Property ShortDescription As String = String.Empty
        Public Property LongDescription As String = String.Empty
        Public Property Parameters As String = String.Empty
        Public Property CreationDate As Date
        Public Property ModificationDate As Date
        Public Property CreationUser As String = String.Empty
        Public Property ModificationUser As String = String.Empty
        Public Property FileDate As Date
        Public Property FileSize As Integer
        Public Property UrlDocumentation As String = String.Empty
        Public Property ProgramCode As String = String.Empty
        Public Property Icon As Byte()
        Public Property FileData As Byte()
    End Class
End Namespace
