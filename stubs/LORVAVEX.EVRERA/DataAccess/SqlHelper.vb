' Stand-in for the maker's EVRERA library: DataAccess.SqlHelper, handing on to the PROCNASA
' stand-in's SqlHelper.
Imports System.Data
Imports ProcnasaSqlHelper = LORVAVEX.PROCNASA.DataAccess.SqlHelper

Namespace DataAccess

    Public NotInheritable Class SqlHelper

        Public Shared Function ExecuteDatatable(ByVal Sql As String, ByVal ConnectionString As String) As DataTable
            Return ProcnasaSqlHelper.ExecuteDatatable(Sql, ConnectionString)
        End Function

        Public Shared Function ExecuteScalar(ByVal Sql As String, ByVal ConnectionString As String) As Object
            Return ProcnasaSqlHelper.ExecuteScalar(Sql, ConnectionString)
        End Function

        Public Shared Function ExecuteNonQuery(ByVal Sql As String, ByVal ConnectionString As String) As Integer
            Return ProcnasaSqlHelper.ExecuteNonQuery(Sql, ConnectionString)
        End Function

    End Class

End Namespace
