' Loads SQL script text from the project's embedded resources into public module fields when the
' module is first accessed, so other code can run each named create-database, upgrade,
' stored-procedure or split-function script by field name. The fields are public and not
' read-only, so any code can replace a script's text at runtime.
Imports System.Net.Mail
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX

Namespace CHK_NET.DataLayer
Public Module ModGlobal
    Public eBookCreateDatabaseScript As String = My.Resources.eBookCreateDatabaseScript
    Public PassCreateDatabaseScript As String = My.Resources.PassCreateDatabaseScript
    Public WelraviaCreateDatabaseScript As String = My.Resources.WelraviaCreateDatabaseScript
    Public eBookUpgradeScript As String = My.Resources.eBookUpgradeScript
    Public PassUpgradeScript As String = My.Resources.PassUpgradeScript
    Public WelraviaUpgradeScript As String = My.Resources.WelraviaUpgradeScript
    ''' <summary>
    ''' The two relational stored-procedure scripts and the split function script are held here
    ''' separately from the create and upgrade scripts.
    ''' </summary>
    Public SPUpdateRelationalCreateScript As String = My.Resources.SPUpdateRelationalCreateScript
    Public SPSaveRelationalCreateScript As String = My.Resources.SPSaveRelationalCreateScript
    Public SplitFunctionCreateScript As String = My.Resources.SplitFunctionCreateScript
    Public MinetraCreateDatabaseScript As String = My.Resources.MinetraCreateDatabaseScript
    Public MinetraUpgradeScript As String = My.Resources.MinetraUpgradeScript
End Module
End Namespace
