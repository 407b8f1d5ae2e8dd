Namespace Common.DataLayer
    ''' <summary>
    ''' One field of a book row to write: the column name, its value and how the value is written.
    ''' </summary>
    Public Class CLS_FieldValues

        Public Property FieldName As String
        Public Property Value As Object
        Public Property FieldType As eBOOK.DataLayer.ModEnums.FieldType

        Public Sub New(ByVal FieldName As String, ByVal Value As Object, Optional ByVal FieldType As eBOOK.DataLayer.ModEnums.FieldType = eBOOK.DataLayer.ModEnums.FieldType.Texto)
            Me.FieldName = FieldName
            Me.Value = Value
            Me.FieldType = FieldType
        End Sub

    End Class
End Namespace
