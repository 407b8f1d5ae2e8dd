' Stand-in for the maker's PROCNASA library: Classes.CLS_GROUP, a user group of the corporate
' DbMinetra database (table tbl_GROUP; DESIGNACION is the group's code).
Imports System.Data

Namespace Classes

    Public Class CLS_GROUP

        ''' <summary>The group's code (tbl_GROUP.DESIGNACION).</summary>
        Public Property Clave As String = String.Empty

        ''' <summary>The group in the first row the SQL returns from DbMinetra, or Nothing when it returns none.</summary>
        Public Shared Function GetGroupDbMinetra(ByVal Sql As String) As CLS_GROUP
            Dim table As DataTable = DataAccess.SqlHelper.ExecuteDatatable(Sql, DbMinetraConnectionString())
            If table.Rows.Count = 0 Then Return Nothing
            Return FromRow(table.Rows(0))
        End Function

        Friend Shared Function FromRow(ByVal Row As DataRow) As CLS_GROUP
            Return New CLS_GROUP With {.Clave = ColumnText(Row, "DESIGNACION")}
        End Function

        ''' <summary>The column's text, trimmed; "" for NULL or a column the row lacks.</summary>
        Friend Shared Function ColumnText(ByVal Row As DataRow, ByVal Column As String) As String
            If Not Row.Table.Columns.Contains(Column) OrElse IsDBNull(Row(Column)) Then Return String.Empty
            Return Row(Column).ToString().Trim()
        End Function

        Friend Shared Function DbMinetraConnectionString() As String
            If [GLOBAL].CONFIG_CORP Is Nothing Then Throw New InvalidOperationException("[GLOBAL].CONFIG_CORP no está establecido.")
            Return [GLOBAL].CONFIG_CORP.DbMinetraConnectionString
        End Function

    End Class

End Namespace
