Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One alert setting (book eAviso), as InternalBooks/CLS_AlertasConfigDAL reads and writes it.</summary>
    Public Class CLS_AlertasConfigInfo
        Public Property Id As Integer
        Public Property Activo As Boolean
        Public Property IdProceso As Integer
        Public Property Instrucciones As String = String.Empty
        Public Property Titulo As String = String.Empty
        Public Property Valor As String = String.Empty
    End Class
End Namespace
