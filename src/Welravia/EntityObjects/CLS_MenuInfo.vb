Namespace Welravia.EntityObjects
    ''' <summary>
    ''' One item of the Welravia menu (NIVMEN00), as Welravia.DataLayer.CLS_NIVMEN00 reads and writes it.
    ''' The String members start empty because FindBy compares them, trimmed, with a new instance's.
    ''' </summary>
    Public Class CLS_MenuInfo
        Public Property Id As Integer
        Public Property ParentId As Integer
        Public Property Code As String = String.Empty
        Public Property OptionName As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property IsActive As Boolean
        Public Property SystemId As Integer
        Public Property Permit As Integer
        Public Property IsShortcut As Boolean
        Public Property ProgramCode As String = String.Empty
    End Class
End Namespace
