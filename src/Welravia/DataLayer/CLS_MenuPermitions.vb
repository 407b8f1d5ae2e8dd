' Stores and reads MENU_ACCESS rows that grant or deny a menu item to a user's initials, a
' position code or a group code. Each save method runs one INSERT through SqlHelper on
' ConnectionString. The read methods select the rows for one key, and GetAllUserPermitions stacks
' the user, position and group rows into a single table. ActivateMenuForUser reads the menu rows
' through CLS_NIVMEN00 and grants each one.
Imports System
Imports System.Data
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.Classes
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects
Imports System.Text

Namespace Welravia.DataLayer

    Public Class CLS_MenuPermitions
        Public Property ConnectionString As String
        ''' <summary>
        ''' Takes the connection string from the global configuration when it exists; otherwise
        ''' ConnectionString stays Nothing until a caller sets it.
        ''' </summary>
        Public Sub New()
            If [GLOBAL].CONFIG IsNot Nothing Then
                ConnectionString = [GLOBAL].CONFIG.WelraviaConnectionString
            End If
        End Sub

        Public Sub New(ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        ''' <summary>
        ''' Inserts one row without looking for an existing one, so saving the same initials and
        ''' item twice leaves two rows. Permition is written as 1 or 0, and doubling single quotes
        ''' keeps a value like AB'C inside one SQL literal. Returns True whenever the helper does
        ''' not throw; exceptions reach the caller.
        ''' </summary>
        Public Function SaveMenuPermition(Initials As String, ItemId As Integer, Permition As Boolean) As Boolean
            SqlHelper.ExecuteNonQuery(String.Format("Insert into MENU_ACCESS(INICIALES,MENU_LOAD_ID,PERMISION) values ('{0}',{1},{2})", Replace(Initials, "'", "''"), ItemId, IIf(Permition, 1, 0)), ConnectionString)
            Return True
        End Function

        ''' <summary>
        ''' Sends one batch holding an INSERT for every menu row, using its EstadoId as the menu item
        ''' id and permission 1. Returns False only when the menu table is null or empty.
        ''' </summary>
        Public Function ActivateMenuForUser(Initials As String) As Boolean
            ' The menu reader gets this instance's connection string, so the menu is read from the
            ' same database the permissions are written to.
            Dim MF As New CLS_NIVMEN00 With {.ConnectionString = Me.ConnectionString}
            Dim MenuTable As DataTable = MF.GetSimpleMenuTable()
            If MenuTable IsNot Nothing AndAlso MenuTable.Rows.Count > 0 Then
                Dim SQL As New StringBuilder
                For Each MenuRow As DataRow In MenuTable.Rows
                    SQL.AppendLine(String.Format("Insert into MENU_ACCESS(INICIALES,MENU_LOAD_ID,PERMISION) values ('{0}',{1},{2})", Replace(Initials, "'", "''"), MenuRow("EstadoId"), 1))
                Next
                SqlHelper.ExecuteNonQuery(SQL.ToString(), ConnectionString)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Same insert shape as SaveMenuPermition, keyed by the trimmed position code;
        ''' SaveGroupMenuPermition below does the same for a trimmed group code.
        ''' </summary>
        Public Function SavePositionMenuPermition(PositionCode As String, ItemId As Integer, Permition As Boolean) As Boolean
            SqlHelper.ExecuteNonQuery(String.Format("Insert into MENU_ACCESS(CODE_POSITION,MENU_LOAD_ID,PERMISION) values ('{0}',{1},{2})", Replace(PositionCode.Trim, "'", "''"), ItemId, IIf(Permition, 1, 0)), ConnectionString)
            Return True
        End Function

        Public Function SaveGroupMenuPermition(GroupCode As String, ItemId As Integer, Permition As Boolean) As Boolean
            SqlHelper.ExecuteNonQuery(String.Format("Insert into MENU_ACCESS(CODE_GROUP,MENU_LOAD_ID,PERMISION) values ('{0}',{1},{2})", Replace(GroupCode.Trim, "'", "''"), ItemId, IIf(Permition, 1, 0)), ConnectionString)
            Return True
        End Function

        Public Function GetMenuPermitionsByUser(Initials As String) As DataTable
            Return SqlHelper.ExecuteDatatable(String.Format("select * from MENU_ACCESS where INICIALES='{0}'", Replace(Initials.Trim, "'", "''")), ConnectionString)
        End Function

        Public Function GetMenuPermitionByPositionCode(PositionCode As String) As DataTable
            Return SqlHelper.ExecuteDatatable(String.Format("select * from MENU_ACCESS where CODE_POSITION='{0}'", Replace(PositionCode.Trim, "'", "''")), ConnectionString)
        End Function

        Public Function GetMenuPermitionByGroupCode(GroupCode As String) As DataTable
            Return SqlHelper.ExecuteDatatable(String.Format("select * from MENU_ACCESS where CODE_GROUP='{0}'", Replace(GroupCode.Trim, "'", "''")), ConnectionString)
        End Function

        ''' <summary>
        ''' Returns the user's rows, then the position rows, then the group rows, all in the first
        ''' table; a grant reached through more than one source appears once per source.
        ''' </summary>
        Public Function GetAllUserPermitions(Initials As String, PositionCode As String, GroupCode As String) As DataTable
            Dim SQL As String
            SQL = String.Format("select * from MENU_ACCESS where INICIALES='{0}'", Replace(Initials, "'", "''"))
            Dim UserDT As DataTable = SqlHelper.ExecuteDatatable(SQL, ConnectionString)
            SQL = String.Format("select * from MENU_ACCESS where CODE_POSITION='{0}'", Replace(PositionCode, "'", "''"))
            Dim PositionDT As DataTable = SqlHelper.ExecuteDatatable(SQL, ConnectionString)
            ' With blank initials the group rows come from GroupCode; otherwise GroupCode is
            ' ignored and the groups come from the user's own GroupsInfo.
            If String.IsNullOrWhiteSpace(Initials) Then
                SQL = String.Format("select * from MENU_ACCESS where CODE_GROUP='{0}'", Replace(GroupCode, "'", "''"))
            Else
                Dim User As CLS_USUARIO = CLS_USUARIO.GetUsuaurioByIniciales_(Initials)
                Dim GroupCondition As String
                ' The list starts with NULL so it is never empty; since NULL matches nothing under
                ' IN, a user with no groups adds no group rows.
                GroupCondition = "(NULL,"
                For Each Group As CLS_GROUP In User.GroupsInfo
                    GroupCondition &= String.Format("'{0}',", Replace(Group.Clave, "'", "''"))
                Next
                ' Drops the trailing comma, so groups A and B give "(NULL,'A','B')" and no group "(NULL)".
                GroupCondition = GroupCondition.TrimEnd(",")
                GroupCondition &= ")"
                SQL = String.Format("select * from MENU_ACCESS where CODE_GROUP in {0}", GroupCondition)
            End If
            Dim GroupDT As DataTable = SqlHelper.ExecuteDatatable(SQL, ConnectionString)
            ' ImportRow copies each row into UserDT, which has the same MENU_ACCESS columns; a
            ' zero count skips the loop.
            For I As Integer = 1 To PositionDT.Rows.Count
                UserDT.ImportRow(PositionDT.Rows(I - 1))
            Next
            For I As Integer = 1 To GroupDT.Rows.Count
                UserDT.ImportRow(GroupDT.Rows(I - 1))
            Next
            Return UserDT
        End Function

    End Class
End Namespace
