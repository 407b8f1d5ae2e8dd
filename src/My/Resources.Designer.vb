'------------------------------------------------------------------------------
' Strongly typed access to the project's resources (My.Resources), written to match Resources.resx.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LORVAVEX.MINETRA.CoreFoundation.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property


        Friend ReadOnly Property eBookCreateDatabaseScript() As String
            Get
                Return ResourceManager.GetString("eBookCreateDatabaseScript")
            End Get
        End Property

        Friend ReadOnly Property PassCreateDatabaseScript() As String
            Get
                Return ResourceManager.GetString("PassCreateDatabaseScript")
            End Get
        End Property

        Friend ReadOnly Property WelraviaCreateDatabaseScript() As String
            Get
                Return ResourceManager.GetString("WelraviaCreateDatabaseScript")
            End Get
        End Property

        Friend ReadOnly Property eBookUpgradeScript() As String
            Get
                Return ResourceManager.GetString("eBookUpgradeScript")
            End Get
        End Property

        Friend ReadOnly Property PassUpgradeScript() As String
            Get
                Return ResourceManager.GetString("PassUpgradeScript")
            End Get
        End Property

        Friend ReadOnly Property WelraviaUpgradeScript() As String
            Get
                Return ResourceManager.GetString("WelraviaUpgradeScript")
            End Get
        End Property

        Friend ReadOnly Property SPUpdateRelationalCreateScript() As String
            Get
                Return ResourceManager.GetString("SPUpdateRelationalCreateScript")
            End Get
        End Property

        Friend ReadOnly Property SPSaveRelationalCreateScript() As String
            Get
                Return ResourceManager.GetString("SPSaveRelationalCreateScript")
            End Get
        End Property

        Friend ReadOnly Property SplitFunctionCreateScript() As String
            Get
                Return ResourceManager.GetString("SplitFunctionCreateScript")
            End Get
        End Property

        Friend ReadOnly Property MinetraCreateDatabaseScript() As String
            Get
                Return ResourceManager.GetString("MinetraCreateDatabaseScript")
            End Get
        End Property

        Friend ReadOnly Property MinetraUpgradeScript() As String
            Get
                Return ResourceManager.GetString("MinetraUpgradeScript")
            End Get
        End Property

        ' issue 17: messages of InternalBooks/CLS_ProgramParametersDAL
        Friend ReadOnly Property ERROR_MESSAGE() As String
            Get
                Return ResourceManager.GetString("ERROR_MESSAGE")
            End Get
        End Property

        Friend ReadOnly Property SQL_HEADERS_PROPERTY_MISSING() As String
            Get
                Return ResourceManager.GetString("SQL_HEADERS_PROPERTY_MISSING")
            End Get
        End Property

        ' issue 21: virtual books
        Friend ReadOnly Property CONFIG_ADD() As String
            Get
                Return ResourceManager.GetString("CONFIG_ADD")
            End Get
        End Property

        Friend ReadOnly Property CONFIG_HDR() As String
            Get
                Return ResourceManager.GetString("CONFIG_HDR")
            End Get
        End Property

    End Module
End Namespace
