Namespace eBOOK.EntityObjects
    ''' <summary>One entry of the eBook log (eBOOK.DataLayer.CLS_Bitacora).</summary>
    Public Class CLS_Bitacora_Info
        ''' <summary>
        ''' Every Integer here starts at 0, LogDate at Date.MinValue and Message at String.Empty, so
        ''' a new entry never holds Nothing.
        ''' </summary>
        Public Property Id As Integer
        Public Property UserId As Integer
        Public Property LogDate As Date
        Public Property LogType As Integer
        Public Property Message As String = String.Empty
    End Class
End Namespace
