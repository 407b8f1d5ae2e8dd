Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A signer group of a workflow step (book of ModPModuleBase.GrupoFirmantes): its cycle and the step key it signs.
    ''' </summary>
    Public Class CLS_GruposFirmantesInfo
        Public Property Id As Integer
        Public Property CicloId As Integer
        Public Property PasoFlujoTrabajo As String = String.Empty
    End Class
End Namespace
