Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One accounting-system setting (book eAccountingSystem), as InternalBooks/CLS_AccountingSystemDAL reads and writes it.</summary>
    Public Class CLS_AccountingSystemInfo
        ''' <summary>
        ''' Like each Integer property of the class, Id is 0 on a new instance, so 0 marks a value
        ''' that was never assigned.
        ''' </summary>
        Public Property Id As Integer
        Public Property Clave As String = String.Empty
        Public Property Nombre As String = String.Empty
        Public Property Descripcion As String = String.Empty
        ''' <summary>
        ''' IdBookPolizas through IdBalanzaComprobacionAnual are Integers, and none is checked here,
        ''' so any number is accepted as given, including 0 or a negative one.
        ''' </summary>
        Public Property IdBookPolizas As Integer
        Public Property IdBookSaldos As Integer
        Public Property IdBookPresupuestos As Integer
        Public Property IdCapturaContable As Integer
        Public Property IdCatalogoCuentas As Integer
        Public Property IdCatalogoDeptos As Integer
        Public Property IdBalanzaComprobacion As Integer
        Public Property IdPolizasPorFecha As Integer
        Public Property IdPolizasXFechaResumen As Integer
        Public Property IdAuxMensual As Integer
        Public Property IdAuxAnual As Integer
        Public Property BookRelacionCuentaDepto As Integer
        Public Property IdBalanzaComprobacionAnual As Integer
        ''' <summary>
        ''' From here to the end every property is a String, not an Integer, even those whose names
        ''' start with Id, Es or l. Each starts as the empty string, so code that needs a number or
        ''' a Boolean must handle the empty case before converting.
        ''' </summary>
        Public Property IdAuxiliarMensualDepto As String = String.Empty
        Public Property IdAuxiliarMensualDeptoNivel As String = String.Empty
        Public Property IdAuxiliarAnualDepto As String = String.Empty
        Public Property IdAuxiliarAnualDeptoNivel As String = String.Empty
        Public Property IdPolizasXFechaResumenDepto As String = String.Empty
        Public Property IdEstadoResultados As String = String.Empty
        Public Property IdEstadoResultadosxDepto As String = String.Empty
        Public Property IdBalanceGeneral As String = String.Empty
        Public Property EsEmpresaConsolidadora As String = String.Empty
        Public Property lBloquearEditarPolizas As String = String.Empty
    End Class
End Namespace
