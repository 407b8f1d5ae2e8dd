' Lists the vouchers of several books that have ContabilizadoIng = 1 and ContabilizadoEgr = 0 for
' a given process year and month. It resolves each book id to its header table through CLS_MAESTRA
' and joins one SELECT per table with UNION ALL into a single query. All results come back in one
' DataTable.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace eBook.DataLayer.Facturak


    Public Class CLS_OperacionDAL

        Public Property ConnectionString As String

        Public Sub New()

            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If

        End Sub

        ''' <summary>
        ''' For example, BookIds 5 and 9 resolve to two tables and give "SELECT … FROM table5 WHERE
        ''' … UNION ALL SELECT … FROM table9 WHERE …". Each element is converted to Integer by the
        ''' For Each.
        ''' </summary>
        Public Function GetComprobantesXContabilizar(BookIds As ArrayList, AnioProceso As Integer, MesProceso As Integer) As DataTable
            Dim qry As String = String.Empty

            For Each bookid As Integer In BookIds
                Dim maestraDAL As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
                Dim HeaderTableName As String = maestraDAL.GetHeaderTableName(bookid)

                ' The separator is added only once qry is non-empty, so the first SELECT has no
                ' leading UNION ALL. Every table must expose the ten listed columns with
                ' compatible types for the union to succeed.
                qry &= IIf(Not String.IsNullOrEmpty(qry), " UNION ALL ", String.Empty) & "SELECT ID, BookId, BookName, Consecutivo, Serie, Folio, RFCEmisor, RFCReceptor, FechaEmision, Total  FROM " & HeaderTableName & " WHERE ContabilizadoIng=1 AND AnioProceso = " & AnioProceso & " AND MesProceso = " & MesProceso & " AND ContabilizadoEgr=0"

            Next

            Dim DT As DataTable = SqlHelper.ExecuteDatatable(qry, ConnectionString)
            Return DT
        End Function


    End Class

End Namespace
