' The namespace is the one CLS_Subset reaches as InternalBooks.X from inside eBook.DataLayer.
Namespace eBOOK.DataLayer.InternalBooks
    ''' <summary>
    ''' One subset configuration of the internal book SubSet_Sist (eBOOK.DataLayer.CLS_Subset): a
    ''' header row and its processes (the detail rows). A new instance's values mean "no filter" to
    ''' FindBy.
    ''' </summary>
    Public Class CLS_SubsetInfo
        ''' <summary>Kind of source the subset reads its rows from (Origen_Tipo).</summary>
        Public Enum eSubSetSourceType
            Book
            View
            Query
        End Enum

        ''' <summary>Document number of the subset's row.</summary>
        Public Property Id As Integer
        Public Property Code As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property SourceType As eSubSetSourceType
        Public Property SourceId As Integer
        Public Property FilterId As Integer
        Public Property AllowNew As Boolean
        Public Property AllowEdit As Boolean
        Public Property DisplayExcelButton As Boolean
        Public Property MultiSelect As Boolean
        Public Property EmailTemplate As Integer
        Public Property DisplayEmailButton As Boolean
        Public Property DisplayPreviewButton As Boolean
        Public Property [ReadOnly] As Boolean
        Public Property AllowDelete As Boolean
        Public Property AllowEditOnGrid As Boolean
        Public Property IdCicloDeFirmas As Integer
        Public Property PermisoABC As Integer
        Public Property GenerateFile As Integer
        Public Property SourceTypeDetail As eSubSetSourceType
        Public Property SourceIdDetail As Integer
        Public Property SourceDetail As Boolean
        Public Property RelationShipFieldDet As String = String.Empty
        Public Property RelationShipFieldEnc As String = String.Empty
        Public Property Processes As New List(Of CLS_SubsetProcessInfo)
    End Class

    ''' <summary>One process of a subset (a detail row of SubSet_Sist).</summary>
    Public Class CLS_SubsetProcessInfo
        Public Property ProcessName As String = String.Empty
        Public Property FullPath As String = String.Empty
        Public Property Parameters As String = String.Empty
        Public Property UpdateAfterExecution As Boolean
        Public Property Visible As Boolean
    End Class
End Namespace
