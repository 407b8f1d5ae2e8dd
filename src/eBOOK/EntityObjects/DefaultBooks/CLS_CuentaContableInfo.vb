Namespace eBOOK.EntityObjects.DefaultBooks
    ''' <summary>An account of the chart of accounts, book eCuentaContable (CLS_CuentaContableDAL).</summary>
    Public Class CLS_CuentaContableInfo
        Public Property Id As Integer
        Public Property CveCtaContable As String = String.Empty
        Public Property Descripcion As String = String.Empty
        ''' <summary>
        ''' TipoCuenta and NivelSum are Short, not Integer, so they only hold values from -32768 to
        ''' 32767.
        ''' </summary>
        Public Property TipoCuenta As Short
        Public Property NivelSum As Short
        Public Property CategoriaCuenta As String = String.Empty
        Public Property CveCtaEquivalencia As String = String.Empty
        Public Property CodAgrupacionSAT As String = String.Empty
        Public Property CodigoBancoSAT As String = String.Empty
        Public Property CtaBeneficiario As String = String.Empty
        ''' <summary>
        ''' Starts at 0 until set, the value a new account carries for its parent.
        ''' </summary>
        Public Property IdCuentaPadre As Integer
        ''' <summary>
        ''' Nivel1 to Nivel8 and TextoNivel1 to TextoNivel8 are sixteen separate texts, each
        ''' starting as String.Empty; the class does not build them from CveCtaContable or check
        ''' them against it.
        ''' </summary>
        Public Property Nivel1 As String = String.Empty
        Public Property Nivel2 As String = String.Empty
        Public Property Nivel3 As String = String.Empty
        Public Property Nivel4 As String = String.Empty
        Public Property Nivel5 As String = String.Empty
        Public Property Nivel6 As String = String.Empty
        Public Property Nivel7 As String = String.Empty
        Public Property Nivel8 As String = String.Empty
        Public Property TextoNivel1 As String = String.Empty
        Public Property TextoNivel2 As String = String.Empty
        Public Property TextoNivel3 As String = String.Empty
        Public Property TextoNivel4 As String = String.Empty
        Public Property TextoNivel5 As String = String.Empty
        Public Property TextoNivel6 As String = String.Empty
        Public Property TextoNivel7 As String = String.Empty
        Public Property TextoNivel8 As String = String.Empty
        ''' <summary>
        ''' False until set, so a new account is not in dollars.
        ''' </summary>
        Public Property EsDolares As Boolean
        Public Property CveCtaComplementaria As String = String.Empty
    End Class
End Namespace
