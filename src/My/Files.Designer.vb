'------------------------------------------------------------------------------
' Strongly typed access to the project's second resource file (My.Resources.Files), written to match
' Files.resx: SQL scripts that the classes run as they are.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    Friend NotInheritable Class Files

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LORVAVEX.MINETRA.CoreFoundation.Files", GetType(Files).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>Creates the procedure actualiza_niveles_ctacont (CLS_CuentaContableDAL.CreateActualizaNivelesCuenta).</summary>
        Friend Shared ReadOnly Property CreaActualizaNivelesCta() As String
            Get
                Return ResourceManager.GetString("CreaActualizaNivelesCta")
            End Get
        End Property

        ''' <summary>Opens client and supplier accounts under a major account (CLS_CuentaContableDAL.AltaCuentaBySCR).</summary>
        Friend Shared ReadOnly Property insert_cum() As String
            Get
                Return ResourceManager.GetString("insert_cum")
            End Get
        End Property

    End Class
End Namespace
