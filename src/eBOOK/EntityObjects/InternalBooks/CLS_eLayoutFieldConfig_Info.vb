Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A field of a file layout (book eLayoutFieldConfig), as InternalBooks.CLS_eLayoutFieldConfig_DAL reads and writes it.
    ''' </summary>
    Public Class CLS_eLayoutFieldConfig_Info
        Public Property Id As Integer
        Public Property eLayoutBookConfigId As Integer
        Public Property FieldName As String = String.Empty
        Public Property ValueIndex As Integer
        Public Property ValueLenght As Integer
        Public Property IsMandatory As Boolean
    End Class
End Namespace
