' Holds one configuration row as plain auto-properties with no logic or validation of its own, so
' any rules on these values must live in the code that fills or reads it.
Namespace eBOOK.DataLayer
Public Class CLS_DashBoardOperationConfig
    Public Property Id As Integer
    ''' <summary>
    ''' Each String property starts as String.Empty, so a new instance reads without null checks,
    ''' though a caller can still assign Nothing.
    ''' </summary>
    Public Property Encabezado As String = String.Empty
    Public Property CNivelD As String = String.Empty
    Public Property Departamento As String = String.Empty
    Public Property Oper1 As String = String.Empty
    Public Property Oper2 As String = String.Empty
    Public Property Oper3 As String = String.Empty
    Public Property Print_Row As Boolean
    Public Property C100 As String = String.Empty
    Public Property D100 As String = String.Empty
    ''' <summary>
    ''' Id, nVar and Renglon default to 0 and Print_Row to False until set.
    ''' </summary>
    Public Property nVar As Integer
    Public Property Renglon As Integer
    Public Property Anexo As String = String.Empty
    Public Property CampoCrystal1 As String = String.Empty
    Public Property CampoCrystal2 As String = String.Empty
    Public Property CampoCrystal3 As String = String.Empty
    Public Property CuentaContable As String = String.Empty
End Class
End Namespace
