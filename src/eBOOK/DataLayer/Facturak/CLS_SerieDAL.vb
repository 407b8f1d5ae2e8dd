' Reads the series catalog, whose physical table is resolved from the key tbSerie through
' CLS_MAESTRA. GetSeriesBookIds returns the distinct book ids that have series, in a shape that
' GetComprobantesXContabilizar accepts as its BookIds list. GetSeriesPAG returns the active series
' numbered 200 to 299 together with their book names. Both methods rely on ConnectionString, which
' the constructor sets from the global configuration.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA

Namespace eBook.DataLayer.Facturak

    Public Class CLS_SerieDAL
        ''' <summary>
        ''' Catalog key, not a table name. It is passed to GetHeaderTableName to get the physical
        ''' series table.
        ''' </summary>
        Dim BookName As String = "tbSerie"
        Public Property ConnectionString As String

        Public Sub New()

            If [GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If

        End Sub


        Public Function GetSeriesBookIds() As ArrayList
            Dim maestraDAL As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            Dim tbSerie As String = maestraDAL.GetHeaderTableName(BookName)

            ' GROUP BY returns each BookId once, and rows with a null BookId are excluded.
            Dim qry As String = $"SELECT BookId FROM {tbSerie} WHERE BookId IS NOT NULL GROUP BY BookId"
            Dim DT As DataTable = SqlHelper.ExecuteDatatable(qry, ConnectionString)
            Dim list As New ArrayList()
            ' Returns an empty list, never Nothing, when the query yields no table or no rows. The
            ' elements are the raw cell values.
            If DT IsNot Nothing Then
                If DT.Rows.Count > 0 Then
                    For Each item As DataRow In DT.Rows
                        list.Add(item.Item("BookId"))
                    Next
                End If
            End If
            Return list
        End Function
        Public Function GetSeriesPAG() As DataTable
            Dim maestraDAL As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            Dim tbSerie As String = maestraDAL.GetHeaderTableName(BookName)
            Dim tbBook As String = maestraDAL.GetHeaderTableName("tbBook")
            ' The SerieId range is inclusive, so 200 and 299 are returned and 300 is not. The LEFT
            ' JOIN keeps series whose BookId has no tbBook row, with a null BookName. Rows are
            ' ordered by BookId descending, then by SerieId ascending.
            Dim qry As String = $"SELECT sr.*, bk.BookName FROM {tbSerie} sr LEFT JOIN {tbBook} bk ON bk.BookId=sr.BookId WHERE sr.SerieId >=200 AND sr.SerieId <= 299 AND sr.IsActiva=1 ORDER BY sr.BookId DESC, sr.SerieId ASC"
            Dim DT As DataTable = SqlHelper.ExecuteDatatable(qry, ConnectionString)
            Return DT
        End Function
    End Class

End Namespace
