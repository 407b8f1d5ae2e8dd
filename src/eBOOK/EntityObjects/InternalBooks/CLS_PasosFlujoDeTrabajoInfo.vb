Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' One step of a signature workflow (book iPasosFlujoDeTrabajo), as InternalBooks.CLS_PasosFlujoDeTrabajoDAL reads and writes it.
    ''' </summary>
    Public Class CLS_PasosFlujoDeTrabajoInfo
        ''' <summary>Column of the step's cycle.</summary>
        Public Const COL_IdCiclo As String = "IdCiclo"

        Public Property Id As Integer
        Public Property IdCiclo As Integer
        Public Property ClavePaso As String = String.Empty
        Public Property Nombre As String = String.Empty
        Public Property Descripcion As String = String.Empty
        Public Property OrdenDelPaso As Integer
        Public Property PermiteImportarDocto As Boolean
        Public Property DigitalizaParaFirmar As Boolean
        Public Property ReglasPaso As String = String.Empty
    End Class
End Namespace
