Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One tree-view configuration of a book (book TreeStructCfg_Sist), as InternalBooks/CLS_BookTreeStructCfg reads and writes it. The Allow* flags start True: reading a row only ever clears them.</summary>
    Public Class CLS_BookTreeStructCfgInfo
        Public Property Id As Integer
        Public Property BookId As Integer
        Public Property Code As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property ParentFieldName As String = String.Empty
        Public Property AllowAddNew As Boolean = True
        Public Property AllowEdit As Boolean = True
        Public Property AllowExportExcel As Boolean = True
        Public Property AllowMoveTree As Boolean = True
        Public Property AllowPrintPreview As Boolean = True
        Public Property AllowDelete As Boolean = True
        Public Property BookCategoryId As Integer
        Public Property IsAccountingCatalog As Boolean
        Public Property AccountCaracterNumber As Integer
        Public Property FieldCfg As List(Of CLS_BookTreeStructFieldInfo)
    End Class
End Namespace
