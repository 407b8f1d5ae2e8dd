' Stand-in for the maker's PROCNASA library: Classes.CLS_USUARIO, a user of the corporate DbMinetra
' database (table tbl_USUARIO: LOGIN, INICIALES, GRUPO_USUARIO = code of the user's group in
' tbl_GROUP). Also the type of [GLOBAL].gUsuario, which the host sets.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient

Namespace Classes

    Public Class CLS_USUARIO

        Public Property Login As String = String.Empty
        Public Property Iniciales As String = String.Empty

        ''' <summary>The user's groups, read from tbl_GROUP when the user is read.</summary>
        Public ReadOnly Property GroupsInfo As New List(Of CLS_GROUP)

        ''' <summary>The user in the first row the SQL returns from DbMinetra, or Nothing when it returns none.</summary>
        Public Shared Function GetUsuarioDbMinetra_(ByVal Sql As String) As CLS_USUARIO
            Dim table As DataTable = DataAccess.SqlHelper.ExecuteDatatable(Sql, CLS_GROUP.DbMinetraConnectionString())
            If table.Rows.Count = 0 Then Return Nothing
            Return FromRow(table.Rows(0))
        End Function

        ''' <summary>The DbMinetra user with these initials, or Nothing.</summary>
        Public Shared Function GetUsuaurioByIniciales_(ByVal Iniciales As String) As CLS_USUARIO
            Using command As New SqlCommand("SELECT * FROM tbl_USUARIO WHERE INICIALES = @INICIALES")
                command.Parameters.AddWithValue("@INICIALES", If(Iniciales, String.Empty))
                Dim table As DataTable = DataAccess.SqlHelper.FillTableFromCommand(command, CLS_GROUP.DbMinetraConnectionString())
                If table.Rows.Count = 0 Then Return Nothing
                Return FromRow(table.Rows(0))
            End Using
        End Function

        Private Shared Function FromRow(ByVal Row As DataRow) As CLS_USUARIO
            Dim user As New CLS_USUARIO With {
                .Login = CLS_GROUP.ColumnText(Row, "LOGIN"),
                .Iniciales = CLS_GROUP.ColumnText(Row, "INICIALES")}
            Dim groupCode As String = CLS_GROUP.ColumnText(Row, "GRUPO_USUARIO")
            If groupCode <> String.Empty Then
                Using command As New SqlCommand("SELECT * FROM tbl_GROUP WHERE DESIGNACION = @DESIGNACION")
                    command.Parameters.AddWithValue("@DESIGNACION", groupCode)
                    For Each groupRow As DataRow In DataAccess.SqlHelper.FillTableFromCommand(command, CLS_GROUP.DbMinetraConnectionString()).Rows
                        user.GroupsInfo.Add(CLS_GROUP.FromRow(groupRow))
                    Next
                End Using
            End If
            Return user
        End Function

    End Class

End Namespace
