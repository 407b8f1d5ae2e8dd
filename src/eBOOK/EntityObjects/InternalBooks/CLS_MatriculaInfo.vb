Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One folio series (book iMatriculaConfig), as InternalBooks/CLS_MatriculaDal reads and writes it.</summary>
    Public Class CLS_MatriculaInfo
        Public Property Id As Integer
        Public Property Serie As String = String.Empty
        Public Property Descripcion As String = String.Empty
        Public Property NextFol As Integer
    End Class
End Namespace
