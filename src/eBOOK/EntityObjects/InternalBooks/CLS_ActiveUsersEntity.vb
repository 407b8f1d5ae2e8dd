Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One active user session (the book CONFIG.ActiveUsersBook), as InternalBooks/CLS_ActiveUsersDAL reads and writes it.</summary>
    Public Class CLS_ActiveUsersEntity
        Public Property Id As Integer
        Public Property UsuarioActivo As String = String.Empty
        Public Property FechaDeInicio As Date
        Public Property Seccion As String = String.Empty
        Public Property IdCaptura As Double
    End Class
End Namespace
