Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One signature cycle (book iCicloDeFirmas), as InternalBooks/CLS_CicloDeFirmasDAL reads and writes it.</summary>
    Public Class CLS_CicloDeFirmasInfo
        ''' <summary>Kind of cycle, stored as its number (TipodeCiclo).</summary>
        Public Enum eTipoDeCiclo
            ''' <summary>
            ''' Normal is the only member and has the value 0, so it is the default of TipodeCiclo.
            ''' Any other stored number still converts to this enum, but without a name.
            ''' </summary>
            Normal
        End Enum

        ''' <summary>
        ''' The Booleans start False and the Integers 0, so a new cycle has PermitirCancelar and
        ''' PermitirDescartar off, and ScheduleId, ReporteLotes and ReporteDevolucion read 0 until
        ''' assigned.
        ''' </summary>
        Public Property Id As Integer
        Public Property Clave As String = String.Empty
        Public Property BookId As Integer
        Public Property Descripcion As String = String.Empty
        Public Property Nombre As String = String.Empty
        Public Property TipodeCiclo As eTipoDeCiclo
        Public Property PermitirCancelar As Boolean
        Public Property PermitirDescartar As Boolean
        Public Property ProcesoTerminalCiclo As Integer
        Public Property UseSchedule As Boolean
        Public Property ScheduleId As Integer
        Public Property ActivarFirmaLote As Boolean
        Public Property AutoFinalizaProceso As Boolean
        Public Property ReporteLotes As Integer
        Public Property ActivaDevolucion As Boolean
        Public Property ReporteDevolucion As Integer
        Public Property CamposValidacionSustitucion As String = String.Empty
    End Class
End Namespace
