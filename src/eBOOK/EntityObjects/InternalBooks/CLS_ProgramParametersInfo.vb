Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A parameter of a procedure (book ProgramParameters), as InternalBooks.CLS_ProgramParametersDAL reads and writes it.
    ''' </summary>
    Public Class CLS_ProgramParametersInfo
        Public Property Id As Integer
        Public Property ProcedureId As Integer
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        ''' <summary>
        ''' Comparator, DefaultValue, FieldType and Type are free strings and start empty; the class
        ''' does not limit them to a fixed set of values.
        ''' </summary>
        Public Property Comparator As String = String.Empty
        Public Property DefaultValue As String = String.Empty
        Public Property FieldType As String = String.Empty
        Public Property Type As String = String.Empty
        Public Property EnvironmentVariable As Integer
        Public Property IdHelp As Integer
        ''' <summary>
        ''' Mandatory and Read_Only both start False and are tied neither to each other nor to
        ''' DefaultValue.
        ''' </summary>
        Public Property Mandatory As Boolean
        Public Property Read_Only As Boolean
    End Class
End Namespace
