Namespace eBOOK.EntityObjects
    ''' <summary>
    ''' One book of the catalogue (CONF_BLOQ), as CLS_Conf_Bloq reads and writes it.
    ''' </summary>
    Public Class CLS_BookInfo
        ''' <summary>
        ''' Enabled is 0, the default of the Status property, so a new book counts as enabled until
        ''' Status is set; Disabled takes 1 by implicit numbering.
        ''' </summary>
        Public Enum eStatus
            Enabled = 0
            Disabled
        End Enum

        ''' <summary>
        ''' Integer properties start at 0 and the dates CreateDate, CloseDate and LastModification
        ''' at Date.MinValue until they are set.
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>
        ''' Each text property starts as String.Empty, so readers can use it without a Nothing
        ''' check; ModuleName is the one text left without an initializer.
        ''' </summary>
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property TemplateId As Integer
        Public Property CreateDate As Date
        Public Property CloseDate As Date
        Public Property InitialFolio As Integer
        Public Property ActualFolio As Integer
        Public Property Status As eStatus
        Public Property LastUser As String = String.Empty
        Public Property LastModification As Date
        Public Property Report1 As String = String.Empty
        Public Property Report2 As String = String.Empty
        Public Property Position As Integer
        Public Property isMonthlyBook As Boolean
        Public Property OptionalProcess As String = String.Empty
        Public Property OptionalParameters As String = String.Empty
        Public Property MandatoryProcess As String = String.Empty
        Public Property MandatoryParameters As String = String.Empty
        ''' <summary>
        ''' IsVirtualBook, IsWorkSpace, IsInternalBook and IsExcelBook are separate flags, each
        ''' False at first; the class does not stop more than one from being True at once.
        ''' </summary>
        Public Property IsVirtualBook As Boolean
        Public Property IsWorkSpace As Boolean
        Public Property IsInternalBook As Boolean
        Public Property IsExcelBook As Boolean
        ''' <summary>
        ''' PartialName1 to PartialName5 are five separate texts, each starting as String.Empty; the
        ''' class does not combine them with Name.
        ''' </summary>
        Public Property PartialName1 As String = String.Empty
        Public Property PartialName2 As String = String.Empty
        Public Property PartialName3 As String = String.Empty
        Public Property PartialName4 As String = String.Empty
        Public Property PartialName5 As String = String.Empty
        Public Property TaskList1 As Integer
        Public Property TaskList2 As Integer
        Public Property Folder As String = String.Empty
        Public Property IsForModule As Boolean
        ''' <summary>Name of the module the book belongs to; Nothing when it belongs to none.</summary>
        Public Property ModuleName As String
        Public Property IdObjetoObligatorio As Integer
        Public Property HeaderTableName As String = String.Empty
        Public Property DetailTableName As String = String.Empty
    End Class
End Namespace
