' Looks up a record by a UUID across several places in one batch, and reads related-document rows
' for an operation. The two UUID lookups share one path. A first query returns rows, and each
' non-empty value from those rows is formatted into its own statement. The statements are combined
' into a single batch, and the first row of the batch result decides the answer. Failures are
' printed to the console and rethrown as a plain exception carrying a formatted message.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.FactoraExt
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace eBook.DataLayer.Facturak
    Public Class CLS_ComprobanteDAL

        ''' <summary>
        ''' When CONFIG is absent or has no system connection string, ConnectionString is left as
        ''' Nothing, and callers must set it before any query runs.
        ''' </summary>
        Public Sub New()
            If Not CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                ConnectionString = CONFIG.SystemConnectionString
            End If
        End Sub

#Region "Propiedades"

        ''' <summary>
        ''' Every query in this class reads this at call time, so changing it redirects later calls.
        ''' </summary>
        Public Property ConnectionString As String

#End Region

#Region "Metodos"

        '**************************************************************************************************************************************************
        '*  METODO QUE OBTIENE EL FOLIO DENTRO DEL LIBRO dbo.Comprobante POR EL ID DEL UUID DEL XML CONSULTADO (9A0F3F9A-02A8-43E0-89F6-96AA2CEF1EDE)  *
        '*  POR ESTE MOTIVO SE SOLICITA QUE DESDE CONTABILIDAD SOLO EXISTA UN COMPROBANTE = CLAVE_PAGO_FACTORAK                                          *
        '**************************************************************************************************************************************************
        Public Function GetFolioxUUID(ByVal UUID As String) As String
            ' This stays Nothing unless a batch row is found, so Nothing means the UUID matched in
            ' none of the searched places.
            GetFolioxUUID = Nothing
            Try
                ' An empty or Nothing UUID is rejected before any database call, and the catch
                ' below rewraps this error as well.
                If String.IsNullOrEmpty(UUID) Then
                    Throw New System.Exception(p.a(-941550346))

                End If

                ' Each row of this result adds at most one statement to the batch built below.
                Dim dtComprobantes As DataTable = SqlHelper.ExecuteDatatable(p.a(-941549672), Me.ConnectionString)
                Dim sql As New System.Text.StringBuilder

                If dtComprobantes IsNot Nothing Then
                    If dtComprobantes.Rows.Count > 0 Then
                        For Each row As DataRow In dtComprobantes.Rows
                            If Not String.IsNullOrEmpty(row(p.a(-941410429)).ToString) Then
                                ' The separator goes before every statement except the first. For
                                ' rows with values A, empty and C, the batch is A's statement, one
                                ' separator line, then C's statement, and the empty row adds
                                ' nothing.
                                If Not String.IsNullOrEmpty(sql.ToString.Trim) Then sql.AppendLine(p.a(-941550504))
                                ' Single quotes in the UUID are doubled, so ab'c is written as
                                ' ab''c where the format string places it.
                                sql.AppendLine(String.Format(p.a(-941550417), p.a(-941550357), row(p.a(-941410429)).ToString.Trim, p.a(-941550343), UUID.Replace("'", "''")))
                            End If
                        Next
                    End If
                End If

                ' If the first query returned no rows or only empty values, no batch runs and the
                ' result stays Nothing.
                If Not String.IsNullOrEmpty(sql.ToString.Trim) Then
                    ' The batch call passes 600 as an extra argument, unlike the first query, and
                    ' only the first row of the returned table is read.
                    Dim dtFolio As DataTable = SqlHelper.ExecuteDatatable(sql.ToString, Me.ConnectionString, 600)

                    If dtFolio IsNot Nothing Then
                        If dtFolio.Rows.Count > 0 Then
                            ' The result is trimmed text from the same column whose name was also
                            ' formatted into each statement.
                            GetFolioxUUID = dtFolio.Rows(0)(p.a(-941550357)).ToString.Trim
                        End If
                    End If

                End If

            Catch ex As System.Exception
                ' Callers receive a new System.Exception whose message wraps the original message,
                ' whatever the original exception type was.
                Dim msg As String = String.Format(p.a(-941550327), ex.Message)
                Console.WriteLine(msg)
                Throw New System.Exception(msg)

            End Try

            Exit Function

        End Function

        '**************************************************************************************************************************************************
        '*  METODO QUE OBTIENE EL COMPROBANTE DEL FOLIO DENTRO DEL LIBRO dbo.Comprobante POR EL ID DEL UUID DEL XML CONSULTADO (9A0F3F9A-02A8-43E0-89F6-96AA2CEF1EDE)  *
        '**************************************************************************************************************************************************
        Public Function GetComprobanteByUUID(ByVal UUID As String) As DataRow
            ' This is the same search as GetFolioxUUID, but it returns the whole first matching
            ' row, and each statement is formatted from only the row value and the escaped UUID.
            GetComprobanteByUUID = Nothing
            Try
                If String.IsNullOrEmpty(UUID) Then
                    Throw New System.Exception(p.a(-941550346))

                End If

                Dim dtComprobantes As DataTable = SqlHelper.ExecuteDatatable(p.a(-941549672), Me.ConnectionString)
                Dim sql As New System.Text.StringBuilder

                If dtComprobantes IsNot Nothing Then
                    If dtComprobantes.Rows.Count > 0 Then
                        For Each row As DataRow In dtComprobantes.Rows
                            If Not String.IsNullOrEmpty(row(p.a(-941410429)).ToString) Then
                                If Not String.IsNullOrEmpty(sql.ToString.Trim) Then sql.AppendLine(p.a(-941550504))
                                sql.AppendLine(String.Format(p.a(-941550236), row(p.a(-941410429)).ToString.Trim, UUID.Replace("'", "''")))
                            End If
                        Next
                    End If
                End If

                If Not String.IsNullOrEmpty(sql.ToString.Trim) Then
                    Dim dtFolio As DataTable = SqlHelper.ExecuteDatatable(sql.ToString, Me.ConnectionString, 600)

                    If dtFolio IsNot Nothing Then
                        If dtFolio.Rows.Count > 0 Then
                            ' The returned DataRow still belongs to its DataTable, so callers can
                            ' read any column the matching statement selected.
                            GetComprobanteByUUID = dtFolio.Rows(0)
                        End If
                    End If

                End If

            Catch ex As System.Exception
                Dim msg As String = String.Format(p.a(-941550327), ex.Message)
                Console.WriteLine(msg)
                Throw New System.Exception(msg)

            End Try

            Exit Function

        End Function

        Public Function GetDocumentosRelacionTable(ByVal OperationBookId As Integer, ByVal OperationId As Integer) As DataTable
            Try
                ' The header table name is resolved on each call through CLS_MAESTRA, using this
                ' instance's connection string, before the query is formatted.
                Dim tableName As String = New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName(p.a(-941550198))
                ' Both ids are formatted as plain integer text, so they need no quote escaping.
                Return SqlHelper.ExecuteDatatable(String.Format(p.a(-941550188), tableName, OperationBookId.ToString, OperationId.ToString), Me.ConnectionString)
            Catch ex As Exception
                Throw ex
            End Try

        End Function

#End Region

    End Class
End Namespace
