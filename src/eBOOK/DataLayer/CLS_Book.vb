' Static helpers for book data: checking a field name against a reserved list, reading the last
' assigned document number from a book's header table, and testing whether a document is in that
' table. The two table lookups first resolve the header table name from the book id through
' Functions.GetHeaderTableName, then run SQL text built from that name against the system
' connection string. The overload taking a book name resolves the id and delegates to the id
' overload. The data methods write failures to the console and rethrow a new Exception carrying
' the formatted message, while the reserved-name check shows a message box instead.
Imports System.Text
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL

Namespace eBOOK.DataLayer
    Public Class CLS_Book

#Region "Metodos Publicos"

        Public Shared Function isReservedName(FieldName As String) As Boolean
            Try
                Dim reservedNames() As String = Functions.ReservedNames
                For fieldIndex As Integer = 0 To reservedNames.Length - 1
                    ' Both sides are trimmed and upper-cased, so " codigo" matches "CODIGO". A
                    ' Nothing FieldName throws here and goes to the handler below.
                    If reservedNames(fieldIndex).Trim.ToUpper = FieldName.Trim.ToUpper Then
                        Return True
                    End If
                Next
                Return False
            Catch ex As Exception
                ' After the message box the function ends without a Return, so the caller gets
                ' False, the Boolean default.
                MessageBox.Show(p.a(-941414547) & ex.TargetSite.Name & p.a(-941380191) & ex.Message, p.a(-941367603), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Function

        Public Shared Function GetLastAssignedDocumentNumber(ByVal BookId As Integer) As Integer

            Try
                Dim headertableName As String = Functions.GetHeaderTableName(BookId)

                ' With an empty table name no branch returns, so the function yields 0, the
                ' Integer default.
                If Not String.IsNullOrEmpty(headertableName) Then
                    Dim result As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format(p.a(-941414488), headertableName), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                    If Not result Is Nothing AndAlso result.Rows.Count > 0 Then
                        ' No rows or a DBNull value in the first row also give 0.
                        If Not IsDBNull(result.Rows(0)(p.a(-941370214))) Then
                            Return CType(result.Rows(0)(p.a(-941370214)), Integer)
                        End If
                    End If
                    Return 0
                End If
            Catch ex As Exception
                Dim exMesg As String = String.Format(p.a(-941414405), ex.Message)
                Console.WriteLine(exMesg)
                Throw New Exception(exMesg)
            End Try

        End Function

        Public Shared Function GetLastAssignedDocumentNumber(ByVal BookName As String) As Integer
            Try
                ' A lookup failure is wrapped once here and then again by the Catch below.
                Return GetLastAssignedDocumentNumber(New CLS_Conf_Bloq().GetBookId(BookName))
            Catch ex As Exception
                Dim exMesg As String = String.Format(p.a(-941414447), ex.Message)
                Console.WriteLine(exMesg)
                Throw New Exception(exMesg)
            End Try
        End Function

        Public Shared Function MinetraVariables() As String
            Return p.a(-941415417)
        End Function

        Public Shared Function MinetraWrite(ByVal AssemblyBookId As String) As String
            ' The book id is inserted into a fixed format string.
            Return String.Format(p.a(-941415356), AssemblyBookId)
        End Function

        Public Shared Function DocumentExistsInBook(ByVal BookId As Integer, ByVal DocumentId As Integer) As Boolean
            Try
                Dim headerTableName As String = Functions.GetHeaderTableName(BookId)
                If Not String.IsNullOrEmpty(headerTableName) Then
                    Dim script As New StringBuilder
                    script.AppendLine(String.Format(p.a(-941415234), headerTableName, DocumentId))
                    script.AppendLine(p.a(-941415175))
                    script.AppendLine(p.a(-941371205))
                    script.AppendLine(p.a(-941415223))
                    ' True only when the scalar equals exactly 1; 0 or any other count gives
                    ' False.
                    Return CInt(SQLDisconectedSchema.ExecuteScalar(script.ToString(), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) = 1
                Else
                    ' This exception is caught just below and rethrown with the outer message.
                    Throw New Exception(String.Format(p.a(-941369699), BookId))
                End If
            Catch ex As Exception
                Dim exMesg As String = String.Format(p.a(-941415207), ex.Message)
                Console.WriteLine(exMesg)
                Throw New Exception(exMesg)
            End Try
        End Function

#End Region

    End Class
End Namespace
