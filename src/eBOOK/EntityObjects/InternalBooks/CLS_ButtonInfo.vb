Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One process button (menu action), as InternalBooks/CLS_Button reads and writes it.</summary>
    Public Class CLS_ButtonInfo
        ''' <summary>
        ''' Every Integer here starts at 0 and every String at the empty string, so a new instance
        ''' carries no path, procedure or parameters until they are assigned.
        ''' </summary>
        Public Property Id As Integer
        Public Property Description As String = String.Empty
        Public Property ExeFullPath As String = String.Empty
        Public Property Order As Integer
        Public Property ProcessType As Integer
        Public Property ProgramName As String = String.Empty
        Public Property ProgramSectionName As String = String.Empty
        Public Property Prompt As String = String.Empty
        Public Property StoredProcedure As String = String.Empty
        Public Property IconPath As String = String.Empty
        Public Property ExeParameters As String = String.Empty
        ''' <summary>
        ''' MinetraOptionType is an Integer while OptionTypeId is a String; they are independent
        ''' properties and nothing here keeps them in step.
        ''' </summary>
        Public Property MinetraOptionType As Integer
        Public Property OptionTypeId As String = String.Empty
        Public Property IdConfiguracion As Integer
        Public Property MinetraParameters As String = String.Empty
        ''' <summary>
        ''' Both Booleans start False, so UpdateAfterExecution and Enabled are off on a new instance
        ''' until set.
        ''' </summary>
        Public Property UpdateAfterExecution As Boolean
        Public Property Enabled As Boolean
    End Class
End Namespace
