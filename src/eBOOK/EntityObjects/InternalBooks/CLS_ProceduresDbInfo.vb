Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A stored-procedure record (book ProceduresDb), as InternalBooks.CLS_ProceduresDbDAL reads and writes it.
    ''' </summary>
    Public Class CLS_ProceduresDbInfo
        Public Property Id As Integer
        Public Property Code As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property StoredProcedure As String = String.Empty
    End Class
End Namespace
