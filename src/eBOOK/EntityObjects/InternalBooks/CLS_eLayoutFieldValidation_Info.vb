Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A validation of a layout field (book eLayoutFieldValidation), as InternalBooks.CLS_eLayoutFieldValidation_DAL reads and writes it.
    ''' </summary>
    Public Class CLS_eLayoutFieldValidation_Info
        Public Property Id As Integer
        Public Property eLayoutFieldConfigId As Integer
        Public Property LevelRisk As Double
        Public Property MessageAlert As String = String.Empty
        Public Property ComparatorType As Integer
        Public Property ComparatorValue As String = String.Empty
        Public Property Regex As String = String.Empty
    End Class
End Namespace
