' Reads and writes rows of the TAB_EST_DESC table as CLS_TabEstInfo objects by building SQL text
' and running it through SqlHelper with the ConnectionString the constructor takes from the global
' config. Insert returns the new row's ID, while Update, Delete and DeleteLogic return the
' affected row count. GetTab_Est(Integer) and FindBy turn each DataRow into an object through the
' protected GetTab_Est(DataRow) mapper. FindBy builds its filter from the fields of a probe object
' that differ from a freshly constructed one. GetBindingId ties these together by reusing a
' matching row found by FindBy, or inserting one when none matches.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace eBook.DataLayer
    Public Class CLS_TAB_EST
        Private Shared ReadOnly sqlEscape As Func(Of Object, String) = AddressOf SqlQuote ' bare sqlEscape in this class gives a quoted literal
        ''' <summary>
        ''' ConnectionString is filled only when the global config exists and its
        ''' SystemConnectionString is non-empty; otherwise it stays Nothing until a caller sets the
        ''' property, and every query below uses whatever value it holds then.
        ''' </summary>
        Public Sub New()
            If (PROCNASA.GLOBAL.CONFIG IsNot Nothing) Then
                If (Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) Then
                    Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
                End If
            End If
        End Sub

#Region "Campos"

        Public Property ConnectionString As String

#End Region

#Region "Metodos"

        ''' <summary>
        ''' Returns the ID of the inserted row, or 0 (the Integer default) when TabEstInfo is
        ''' Nothing, because no statement runs then.
        ''' </summary>
        Public Function Insert(ByVal TabEstInfo As CLS_TabEstInfo) As Integer

            If TabEstInfo IsNot Nothing Then
                With TabEstInfo
                    ' The OUTPUT Inserted.ID clause makes the INSERT itself yield the new identity
                    ' as a one-cell result, which is what ExecuteScalar hands back. Text fields go
                    ' through sqlEscape, but MultipleBookId and FilterId are appended as bare
                    ' numbers. Status maps to 1 only for Activo and to 0 for any other value.
                    Dim cmdText As String = "INSERT INTO [TAB_EST_DESC] ([TAB_EST_COD], [TAB_EST_DESC],[TAB_EST_NOME_TAB],[TAB_EST_COL_1_CHAV],[TAB_EST_COL_2_COD_DESC],[TAB_EST_COL_3],[TAB_EST_COL_4],[TAB_EST_COL_5],[TAB_EST_COL_6],[TAB_EST_LABEL_1],[TAB_EST_LABEL_2],[TAB_EST_LABEL_3],[TAB_EST_LABEL_4],[TAB_EST_LABEL_5],[TAB_EST_LABEL_6],[MLTP_BOOK_ID],[TAB_EST_ATIV],[FILTER_ID])" & _
                                "OUTPUT Inserted.ID " & _
                                [String].Format("VALUES ({0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10},{11},{12},{13},{14},{15}, {16}, {17})", sqlEscape(.Code), sqlEscape(.Description), sqlEscape(.TableName), sqlEscape(.Field1), sqlEscape(.Field2), sqlEscape(.Field3), sqlEscape(.Field4), sqlEscape(.Field5), sqlEscape(.Field6), sqlEscape(.Header1), sqlEscape(.Header2), sqlEscape(.Header3), sqlEscape(.Header4), sqlEscape(.Header5), sqlEscape(.Header6), .MultipleBookId, IIf(.Status = CLS_TabEstInfo.eStatus.Activo, "1", "0"), .FilterId)

                    Return SqlHelper.ExecuteScalar(cmdText, ConnectionString)
                End With
            End If

        End Function

        ''' <summary>
        ''' Rewrites every column of the row whose ID equals TabEstInfo.Id; returns 0 without
        ''' querying when the argument is Nothing.
        ''' </summary>
        Public Function Update(ByVal TabEstInfo As CLS_TabEstInfo) As Integer

            If TabEstInfo IsNot Nothing Then
                With TabEstInfo
                    ' The trailing SELECT @@ROWCOUNT makes the scalar result the number of rows
                    ' changed, so an Id that matches no row gives 0 rather than an error.
                    Dim cmdText As String = "UPDATE [TAB_EST_DESC] SET [TAB_EST_COD] = " & sqlEscape(.Code) & ", [TAB_EST_DESC] = " & sqlEscape(.Description) & ", [TAB_EST_NOME_TAB] = " & sqlEscape(.TableName) & ", [TAB_EST_COL_1_CHAV] = " & sqlEscape(.Field1) & ", [TAB_EST_COL_2_COD_DESC] = " & sqlEscape(.Field2) & ", [TAB_EST_COL_3] = " & sqlEscape(.Field3) & ", [TAB_EST_COL_4] = " & sqlEscape(.Field4) & ", [TAB_EST_COL_5] = " & sqlEscape(.Field5) & ", [TAB_EST_COL_6] = " & sqlEscape(.Field6) & ", [TAB_EST_LABEL_1] = " & sqlEscape(.Header1) & ", [TAB_EST_LABEL_2] = " & sqlEscape(.Header2) & ", [TAB_EST_LABEL_3] = " & sqlEscape(.Header3) & ", [TAB_EST_LABEL_4] = " & sqlEscape(.Header4) & ", [TAB_EST_LABEL_5] = " & sqlEscape(.Header5) & ", [TAB_EST_LABEL_6] = " & sqlEscape(.Header6) & ", [MLTP_BOOK_ID] = " & .MultipleBookId & ", [TAB_EST_ATIV] = " & IIf(.Status = CLS_TabEstInfo.eStatus.Activo, "1", "0") & ",[FILTER_ID]=" & .FilterId & " WHERE [ID] = " & .Id & " ; SELECT @@ROWCOUNT"
                    Return SqlHelper.ExecuteScalar(cmdText, ConnectionString)
                End With
            End If

        End Function

        ''' <summary>
        ''' Physically removes the row and returns the number of rows deleted, which is 0 for an
        ''' unknown ID.
        ''' </summary>
        Public Function Delete(ByVal TabEstId As Integer) As Integer

            Dim cmdText As String = "DELETE [TAB_EST_DESC] WHERE [ID] = " & TabEstId & " ; SELECT @@ROWCOUNT"
            Return SqlHelper.ExecuteScalar(cmdText, ConnectionString)

        End Function

        ''' <summary>
        ''' Soft delete: the row stays in the table with TAB_EST_ATIV set to 0, so
        ''' GetTab_Est(Integer) still returns it with Status Inactivo, while GetTab_Est_ no longer
        ''' matches it.
        ''' </summary>
        Public Function DeleteLogic(ByVal TabEstId As Integer) As Integer

            Dim cmdText As String = "UPDATE [TAB_EST_DESC] Set [TAB_EST_ATIV]=0 WHERE [ID] = " & TabEstId & " ; SELECT @@ROWCOUNT"

            Return SqlHelper.ExecuteScalar(cmdText, ConnectionString)

        End Function

        ''' <summary>
        ''' Returns Nothing when no row has this ID; otherwise maps the first row returned.
        ''' </summary>
        Public Function GetTab_Est(ByVal Tab_Id As Integer) As CLS_TabEstInfo
            Dim TabEstInfo As CLS_TabEstInfo = Nothing

            Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM [TAB_EST_DESC] WHERE [ID] = " & Tab_Id, ConnectionString)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    TabEstInfo = GetTab_Est(dt.Rows(0))
                End If
            End If

            Return TabEstInfo
        End Function

        ''' <summary>
        ''' Looks up an active row by exact description and returns its TAB_EST_COD converted to
        ''' Integer, or 0 when no active row matches. Single quotes are doubled so a description
        ''' such as O'Brien becomes the literal 'O''Brien'.
        ''' </summary>
        Public Function GetTab_Est_(ByVal descripcion As String) As Integer
            Dim Tab_Est_cod As Integer = 0

            Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM [TAB_EST_DESC] WHERE [TAB_EST_DESC] = '" & Replace(descripcion, "'", "''") & "' and tab_est_atiV!=0", ConnectionString)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    Tab_Est_cod = dt.Rows(0).Item("tab_est_cod")
                End If
            End If
            Return Tab_Est_cod
        End Function

        ''' <summary>
        ''' Maps one TAB_EST_DESC row onto a new CLS_TabEstInfo and throws ArgumentException when
        ''' Row is Nothing.
        ''' </summary>
        Protected Function GetTab_Est(ByVal Row As DataRow) As CLS_TabEstInfo
            If (Row IsNot Nothing) Then
                Dim TabEstInfo As CLS_TabEstInfo = New CLS_TabEstInfo()
                With TabEstInfo
                    ' ID, MLTP_BOOK_ID and FILTER_ID are copied only when not DBNull, so a null
                    ' column leaves the property at whatever default the constructor set.
                    If (Not IsDBNull(Row("ID"))) Then
                        .Id = Row("ID")
                    End If
                    ' Text columns are converted with ToString and trimmed, so a DBNull becomes an
                    ' empty string and padding stored in fixed-width columns is removed.
                    .Code = Row("TAB_EST_COD").ToString().Trim()
                    .Description = Row("TAB_EST_DESC").ToString().Trim()
                    .TableName = Row("TAB_EST_NOME_TAB").ToString().Trim()
                    .Field1 = Row("TAB_EST_COL_1_CHAV").ToString().Trim()
                    .Field2 = Row("TAB_EST_COL_2_COD_DESC").ToString().Trim()
                    .Field3 = Row("TAB_EST_COL_3").ToString().Trim()
                    .Field4 = Row("TAB_EST_COL_4").ToString().Trim()
                    .Field5 = Row("TAB_EST_COL_5").ToString().Trim()
                    .Field6 = Row("TAB_EST_COL_6").ToString().Trim()
                    .Header1 = Row("TAB_EST_LABEL_1").ToString().Trim()
                    .Header2 = Row("TAB_EST_LABEL_2").ToString().Trim()
                    .Header3 = Row("TAB_EST_LABEL_3").ToString().Trim()
                    .Header4 = Row("TAB_EST_LABEL_4").ToString().Trim()
                    .Header5 = Row("TAB_EST_LABEL_5").ToString().Trim()
                    .Header6 = Row("TAB_EST_LABEL_6").ToString().Trim()
                    If (Not IsDBNull(Row("MLTP_BOOK_ID"))) Then
                        .MultipleBookId = Row("MLTP_BOOK_ID")
                    End If

                    ' Only a stored 0 switches Status to Inactivo; any other value keeps the
                    ' constructor's default Status.
                    If Row("TAB_EST_ATIV").ToString().Trim() = "0" Then .Status = CLS_TabEstInfo.eStatus.Inactivo
                    If (Not IsDBNull(Row("FILTER_ID"))) Then
                        .FilterId = Row("FILTER_ID")

                    End If

                End With
                Return TabEstInfo
            Else
                Throw New ArgumentException("Row")
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing, not an empty list, when TabEst is Nothing or when no rows match, so
        ''' callers must check for Nothing before using Count.
        ''' </summary>
        Public Overridable Function FindBy(ByVal TabEst As CLS_TabEstInfo) As List(Of CLS_TabEstInfo)

            Dim listTab As List(Of CLS_TabEstInfo) = Nothing
            If TabEst IsNot Nothing Then
                ' A freshly constructed CLS_TabEstInfo serves as the reference: only properties
                ' that differ from its defaults become conditions. String properties are compared
                ' case-insensitively, and the conditions are joined with AND.
                Dim tabDefault As New CLS_TabEstInfo
                Dim where As String = [String].Empty
                With TabEst
                    If .MultipleBookId <> tabDefault.MultipleBookId Then
                        If where.Trim() = [String].Empty Then
                            where &= "[MLTP_BOOK_ID]=" & .MultipleBookId
                        Else
                            where &= " AND [MLTP_BOOK_ID]=" & .MultipleBookId
                        End If
                    End If
                    If String.Compare(.Field1, tabDefault.Field1, True) <> 0 Then
                        If where.Trim() = [String].Empty Then
                            where &= "[TAB_EST_COL_1_CHAV]='" & Replace(.Field1, "'", "''") & "'"
                        Else
                            where &= " AND [TAB_EST_COL_1_CHAV]='" & Replace(.Field1, "'", "''") & "'"
                        End If
                    End If
                    If String.Compare(.Code, tabDefault.Code, True) <> 0 Then
                        If where.Trim() = [String].Empty Then
                            where &= "[TAB_EST_COD]='" & Replace(.Code, "'", "''") & "'"
                        Else
                            where &= " AND [TAB_EST_COD]='" & Replace(.Code, "'", "''") & "'"
                        End If
                    End If
                    If String.Compare(.Description, tabDefault.Description, True) <> 0 Then
                        If where.Trim() = [String].Empty Then
                            where &= "[TAB_EST_DESC]='" & Replace(.Description, "'", "''") & "'"
                        Else
                            where &= " AND [TAB_EST_DESC]='" & Replace(.Description, "'", "''") & "'"
                        End If
                    End If
                    If String.Compare(.Header1, tabDefault.Header1, True) <> 0 Then
                        If where.Trim() = [String].Empty Then
                            where &= "[TAB_EST_LABEL_1]='" & Replace(.Header1, "'", "''") & "'"
                        Else
                            where &= " AND [TAB_EST_LABEL_1]='" & Replace(.Header1, "'", "''") & "'"
                        End If
                    End If
                    ' For example, if only MultipleBookId=5 and Code=A'B differ from the defaults,
                    ' the query ends with WHERE [MLTP_BOOK_ID]=5 AND [TAB_EST_COD]='A''B'.
                    If .Id <> tabDefault.Id Then
                        If where.Trim() = [String].Empty Then
                            where &= "[ID]=" & .Id
                        Else
                            where &= " AND [ID]=" & .Id
                        End If
                    End If
                    If String.Compare(.TableName, tabDefault.TableName, True) <> 0 Then
                        If where.Trim() = [String].Empty Then
                            where &= "[TAB_EST_NOME_TAB]='" & Replace(.TableName, "'", "''") & "'"
                        Else
                            where &= " AND [TAB_EST_NOME_TAB]='" & Replace(.TableName, "'", "''") & "'"
                        End If
                    End If

                    If .FilterId <> tabDefault.FilterId Then
                        If where.Trim() = [String].Empty Then
                            where &= [String].Format("[FILTER_ID]={0}", .FilterId)
                        Else
                            where &= [String].Format(" AND [FILTER_ID]={0}", .FilterId)
                        End If
                    End If

                End With

                ' When no property differs from its default, no WHERE is added and every row in
                ' the table is returned.
                If where <> String.Empty Then where = " WHERE " + where
                Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM [TAB_EST_DESC]" + where, ConnectionString)

                If dt IsNot Nothing Then
                    If dt.Rows.Count > 0 Then

                        listTab = New List(Of CLS_TabEstInfo)()
                        For Each row As DataRow In dt.Rows
                            listTab.Add(GetTab_Est(row))
                        Next
                    End If
                End If
            Else
                ' A Nothing argument shows a message box instead of throwing, and the method then
                ' returns Nothing.
                MessageBox.Show("TabEst es un dato requerido")
            End If
            Return listTab
        End Function

        ''' <summary>
        ''' Returns the ID of the TAB_EST_DESC row that binds FieldName of book BookName, creating
        ''' the row if needed. It throws when either name is empty and returns 0 when the book ID is
        ''' not positive.
        ''' </summary>
        Public Function GetBindingId(ByVal BookName As String, ByVal FieldName As String, FieldDescription As String) As Integer
            If (Not String.IsNullOrEmpty(BookName) AndAlso Not String.IsNullOrEmpty(FieldName)) Then
                Dim bookId As Integer = (New CLS_Conf_Bloq()).GetBookId(BookName)
                If bookId > 0 Then
                    Dim Tab_Est As New CLS_TabEstInfo()
                    ' For example, bookId 12 and FieldName CLIENTE give the code 12_CLIENTE.
                    Tab_Est.Code = bookId & "_" & FieldName
                    Tab_Est.Description = [String].Format("Información generada por el libro {0}", BookName)
                    Tab_Est.TableName = Functions.GetHeaderTableName(BookName)
                    Tab_Est.Field1 = FieldName
                    Tab_Est.Header1 = FieldDescription
                    ' FindBy filters on Code, Description, TableName, Field1 and Header1 together,
                    ' so an existing row is reused only when all of these match. A different
                    ' FieldDescription for the same field leads to a new row being inserted.
                    Dim resultTabEst As List(Of CLS_TabEstInfo) = FindBy(Tab_Est)
                    If resultTabEst IsNot Nothing Then
                        If resultTabEst.Count > 0 Then
                            Return resultTabEst(0).Id
                        End If
                    End If
                    ' Reached when FindBy returns Nothing; the result is the new row's ID from
                    ' Insert.
                    Return Insert(Tab_Est)
                End If

            Else
                Throw New Exception("No pueden estar vacios el nombre del libro ni el del campo")
            End If
            ' Reached only when bookId is 0 or less; Nothing converts to 0 for an Integer result.
            Return Nothing
        End Function

#End Region

    End Class
End Namespace
