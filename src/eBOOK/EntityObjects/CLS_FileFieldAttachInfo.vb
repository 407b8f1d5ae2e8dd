Namespace eBOOK.EntityObjects
    ''' <summary>
    ''' A file attached to one field of one row of a book (FNFIELD_ATTACH, through
    ''' eBOOK.DataLayer.CLS_FileFieldAttachmentDAO): the book, the section (SectionType, one
    ''' character), the row and the field name are its key.
    ''' </summary>
    Public Class CLS_FileFieldAttachInfo
        Public Property FileName As String = String.Empty
        Public Property FileSize As Integer
        Public Property FileData As Byte()
        Public Property ContentType As String = String.Empty
        Public Property BookId As Integer
        Public Property SectionType As String = String.Empty
        Public Property RowId As Integer
        Public Property FieldName As String = String.Empty
        ''' <summary>Initials of the user who wrote the file (at most 6 characters).</summary>
        Public Property UserInitials As String = String.Empty
    End Class
End Namespace
