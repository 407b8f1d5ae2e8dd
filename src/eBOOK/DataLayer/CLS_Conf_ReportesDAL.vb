Imports Oracle.ManagedDataAccess.Client
Imports System.Windows.Forms
Imports System.Text
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.Funciones

Namespace eBOOK.DataLayer
Partial Public Class CLS_Conf_ReportesDAL
    Inherits CLS_BaseConf_ReportesDAL

    Public Const SPBaseName As String = "usp_RPT_"

    ''' <summary>
    ''' Runs before Insert. It rejects a name that is blank after trimming, then formats the escaped
    ''' name into p.SQLReportExist and runs it as a scalar query. Only a result of exactly 1 raises
    ''' the duplicate-name error, so any other count passes. The function either throws or returns
    ''' True; it never returns False.
    ''' </summary>
    Private Function validateRecord(ReportInfo As EntityObjects.CLS_ReportInfo) As Boolean

        With ReportInfo

            If .Name.Trim = String.Empty Then
                Throw New Exception(p.Report_Name_Cant_be_empty)
            End If

            ' The name is escaped with sqlEscape but not trimmed here, unlike in the emptiness
            ' test above and the error message below.
            Dim sqlExist As String = String.Format(p.SQLReportExist, sqlEscape(.Name))
            Dim existingRecord As Integer = SqlHelper.ExecuteScalar(sqlExist, ConnectionString)
            If existingRecord = 1 Then
                Throw New Exception(String.Format(p.Report_Already_Exist, ReportInfo.Name.Trim))
            End If
        End With


        Return True
    End Function

    ''' <summary>
    ''' Formats p.SQLClearQuestions with the report Id, runs it through ExecuteScalar and returns
    ''' the scalar as an Integer. Any failure is rethrown as a plain Exception that carries only the
    ''' original message, not its type or inner exception.
    ''' </summary>
    Public Function ClearQuestions(ReportInfo As EntityObjects.CLS_ReportInfo) As Integer
        Try
            Dim isDeleted As Integer = SqlHelper.ExecuteScalar(String.Format(p.SQLClearQuestions, ReportInfo.Id), ConnectionString)
            Return isDeleted
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' The base Insert is reached only after validateRecord returns. Because validateRecord signals
    ''' a blank or duplicate name by throwing, callers see those cases as exceptions rather than as
    ''' the zero default of newRecord.
    ''' </summary>
    Public Overrides Function Insert(ReportInfo As EntityObjects.CLS_ReportInfo) As Integer
        Dim newRecord As Integer
        If (validateRecord(ReportInfo)) Then
            newRecord = MyBase.Insert(ReportInfo)
        End If
        Return newRecord
    End Function

    ''' <summary>
    ''' Regenerates a report's procedure. It reads the report's question rows, turns each one into a
    ''' parameter declaration and picks a procedure name. It then wraps ReportInfo.SQLStatement in a
    ''' drop-and-create script and runs that script together with the access-group update on one
    ''' connection and transaction. On success it sets ReportInfo.StoredProcedure and returns True
    ''' when the update's scalar is zero or more.
    ''' </summary>
    Public Function UpdateBaseStoredProcedure(ReportInfo As EntityObjects.CLS_ReportInfo) As Boolean

        Dim sSQL As String = String.Format(p.SQlser_ReadStoredParameters, ReportInfo.Id)
        Dim dtParameters As DataTable = SqlHelper.ExecuteDatatable(sSQL, ConnectionString)
        ' Declarations accumulate here. The delimiter is prefixed only when something is already
        ' collected, so three questions produce decl1, then delim+decl2, then delim+decl3, with no
        ' leading delimiter.
        Dim sParameters As New StringBuilder
        If dtParameters IsNot Nothing Then
            If dtParameters.Rows.Count > 0 Then
                For Each Parameter As DataRow In dtParameters.Rows
                    ' Rows with a blank QUESTION_STRING are skipped. The type is trimmed and
                    ' upper-cased before matching, and a type that matches none of the four cases
                    ' adds no declaration.
                    If Parameter("QUESTION_STRING").ToString.Trim <> String.Empty Then
                        Dim filterType As String = Parameter("QUESTION_STRING").ToString.Trim.ToUpper
                        Select Case filterType
                            Case p._Type_Text
                                sParameters.AppendFormat(p.SPQuestionDeclaration, IIf(sParameters.ToString.Trim <> String.Empty, p.ParamsDelimiter, String.Empty), Parameter("SHORT_DESCRIPTION").ToString.Trim)
                                Exit Select
                            Case p._Type_Select
                                sParameters.AppendFormat(p.SPQuestionDeclaration_ID, IIf(sParameters.ToString.Trim <> String.Empty, p.ParamsDelimiter, String.Empty), Parameter("SHORT_DESCRIPTION").ToString.Trim)
                                Exit Select
                            Case p._Type_CheckBox
                                sParameters.AppendFormat(p.SPQuestionDeclaration_CheckBox, IIf(sParameters.ToString.Trim <> String.Empty, p.ParamsDelimiter, String.Empty), Parameter("SHORT_DESCRIPTION").ToString.Trim)
                                Exit Select
                            Case p._Type_Date
                                sParameters.AppendFormat(p.SPQuestionDeclaration_DATE, IIf(sParameters.ToString.Trim <> String.Empty, p.ParamsDelimiter, String.Empty), Parameter("SHORT_DESCRIPTION").ToString.Trim)
                                Exit Select
                        End Select
                    End If
                Next
            End If
        End If

        ' The lookup uses the trimmed, upper-cased, escaped name. A scalar of exactly 1 selects
        ' the p.SPBaseName_SP format, and any other value selects p.SPBaseName_RPT; both formats
        ' receive SPBaseName and the same upper-cased name.
        sSQL = p.SQLFindSP_Name & sqlEscape(ReportInfo.Name.Trim.ToUpper) & p.SQLFindApostrofe
        Dim ValidateReportNAME As Integer = SqlHelper.ExecuteScalar(sSQL, ConnectionString)
        Dim spName As String = String.Empty

        If ValidateReportNAME = 1 Then
            spName = String.Format(p.SPBaseName_SP, SPBaseName, ReportInfo.Name.Trim.ToUpper)
        Else
            spName = String.Format(p.SPBaseName_RPT, SPBaseName, ReportInfo.Name.Trim.ToUpper)
        End If


        ' The script is built in a fixed order: drop text, header stamped with the current time,
        ' create-or-replace line, parameter opener, procedure name, optional parameter list,
        ' parameter closer, body text, the report's SQL verbatim and the terminator. With no
        ' questions, the parameter-list line is left out entirely.
        Dim sqlSTATEMENT As New StringBuilder(p.DROP_Procedure)
        sqlSTATEMENT.AppendLine()
        sqlSTATEMENT.AppendLine(String.Format(p.CreateProcedureHeader, Now))
        sqlSTATEMENT.AppendLine(p.CreateProcedureCreateOrReplace)
        sqlSTATEMENT.AppendLine(p.CreateProcedureParametersBegin)
        sqlSTATEMENT.AppendLine(spName)
        If sParameters.ToString.Trim <> String.Empty Then
            sqlSTATEMENT.AppendLine(sParameters.ToString)
        End If
        sqlSTATEMENT.AppendLine(p.CreateProcedureParametersEnd)
        sqlSTATEMENT.AppendLine(p.CreateProcedureBody)
        sqlSTATEMENT.Append(ReportInfo.SQLStatement)
        sqlSTATEMENT.AppendLine()
        sqlSTATEMENT.AppendLine(p.CreateProcedureSemicolon)

        Dim cn As SqlClient.SqlConnection
        Dim tx As SqlClient.SqlTransaction

        ' When SqlHelper.CHKConnections is set, the connection and transaction come from
        ' GetCHKConnections, and this method never commits, rolls back or closes them. Otherwise
        ' it opens its own connection with a ReadCommitted transaction and settles that
        ' transaction in the Finally block.
        If SqlHelper.CHKConnections IsNot Nothing Then
            Dim c As Tuple(Of SqlClient.SqlConnection, SqlClient.SqlTransaction) = SqlHelper.GetCHKConnections(ConnectionString)
            cn = c.Item1
            tx = c.Item2
        Else
            cn = New SqlClient.SqlConnection(ConnectionString)
            cn.Open()
            tx = cn.BeginTransaction(IsolationLevel.ReadCommitted)
        End If

        ' Reset to -1 before the commands run. If either command throws, the Finally block sees a
        ' negative value and rolls back the locally owned transaction, and the exception still
        ' reaches the caller.
        ValidateReportNAME = -1
        Try
            Using cmd As New SqlClient.SqlCommand(sqlSTATEMENT.ToString, cn, tx)
                cmd.ExecuteNonQuery()
            End Using
            ' Runs inside the same transaction as the procedure script, so a locally owned
            ' transaction commits or rolls back both together. Its scalar decides commit and
            ' return value; a Nothing scalar converts to 0 and counts as success.
            sSQL = String.Format(p.UpdateAccessGroup, SPBaseName, ReportInfo.Name, ReportInfo.Id)
            Using chkCmd As New SqlClient.SqlCommand(sSQL, cn, tx)
                ValidateReportNAME = chkCmd.ExecuteScalar
            End Using
            ' Set only after both commands succeed. It uses the p.SPBaseName_StoredProcedure
            ' format, which is separate from the format that named the procedure in the script.
            ReportInfo.StoredProcedure = String.Format(p.SPBaseName_StoredProcedure, SPBaseName, ReportInfo.Name.Trim.ToUpper)
        Finally
            ' Only the locally opened connection is settled and closed here; a shared connection
            ' from GetCHKConnections is left for its owner.
            If SqlHelper.CHKConnections Is Nothing Then
                If ValidateReportNAME >= 0 Then
                    tx.Commit()
                Else
                    tx.Rollback()
                End If

                If cn IsNot Nothing Then cn.Close()
            End If
        End Try
        Return ValidateReportNAME >= 0

    End Function

    ''' <summary>
    ''' Starts from p.SelectBaseSQLW and appends one condition for each property that differs from a
    ''' freshly constructed CLS_ReportInfo, so default values mean no filter. Text values are
    ''' escaped, while Id and ReporteX are appended as they are. A Nothing argument throws;
    ''' otherwise the result is a list, empty when nothing matches.
    ''' </summary>
    Public Overrides Function FindBy(ReportInfo As EntityObjects.CLS_ReportInfo) As List(Of EntityObjects.CLS_ReportInfo)

        Dim rows As List(Of EntityObjects.CLS_ReportInfo) = Nothing

        If Not ReportInfo Is Nothing Then
            Dim filterStr As String = p.SelectBaseSQLW

            Dim reportEmpty As New EntityObjects.CLS_ReportInfo

            If (ReportInfo.Id <> reportEmpty.Id) Then
                filterStr += p.AND_Report_Id & ReportInfo.Id
            End If

            If (ReportInfo.Name <> reportEmpty.Name) Then
                filterStr += p.AND_Report_Name & sqlEscape(ReportInfo.Name) & p.SpaceChar
            End If

            ' Description is compared without regard to case, and StoredProcedure after trimming
            ' and upper-casing. A value that differs from the default only in letter case
            ' therefore adds no filter for these two, while Name and ReportType compare exactly.
            If String.Compare(ReportInfo.Description, reportEmpty.Description, True) <> 0 Then
                filterStr += p.AND_Report_Description & sqlEscape(ReportInfo.Description) & p.SpaceChar
            End If

            If (ReportInfo.ReportType <> reportEmpty.ReportType) Then
                filterStr += p.AND_Report_RepType & sqlEscape(ReportInfo.ReportType) & p.SpaceChar
            End If
            If (ReportInfo.ReporteX <> reportEmpty.ReporteX) Then
                filterStr += p.AND_Report_ReporteX & ReportInfo.ReporteX
            End If
            If (ReportInfo.StoredProcedure.Trim.ToUpper <> reportEmpty.StoredProcedure.Trim.ToUpper) Then
                filterStr += p.AND_Report_StoredProcedure & sqlEscape(ReportInfo.StoredProcedure) & p.SpaceChar
            End If

            Dim sSQL As String = String.Format(p.SelectBaseSQL, filterStr)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(sSQL, ConnectionString)
            rows = New List(Of EntityObjects.CLS_ReportInfo)

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    rows.Add(GetReport(dr))
                Next
            End If

        Else
            Throw New Exception(p.ErrorMessage)
        End If

        Return rows

    End Function

    ''' <summary>
    ''' Lighter lookup that fills only Id and Name. While filterStr is still empty, Id, Name,
    ''' ReporteX and StoredProcedure use their leading-condition variants; Description and
    ''' ReportType always use the joined form. Returns Nothing when the argument is Nothing, when no
    ''' rows match, or after an error, which is written to the console instead of thrown.
    ''' </summary>
    Public Function SimpleHelp_findBy(Report As EntityObjects.CLS_ReportInfo) As EntityObjects.CLS_ReportInfo()

        Dim filterStr As String = String.Empty
        Dim rows As EntityObjects.CLS_ReportInfo() = Nothing

        Try
            If Not Report Is Nothing Then
                Dim reportEmpty = New EntityObjects.CLS_ReportInfo

                If Report.Id <> reportEmpty.Id Then
                    If filterStr = String.Empty Then
                        filterStr &= p.AND_ReportId & Report.Id
                    Else
                        filterStr += p.AND_Report_Id & Report.Id
                    End If
                End If

                If (Report.Name <> reportEmpty.Name) Then
                    If filterStr = String.Empty Then
                        filterStr &= p.AND_ReportName & sqlEscape(Report.Name) & p.SpaceChar
                    Else
                        filterStr += p.AND_Report_Name & sqlEscape(Report.Name) & p.SpaceChar
                    End If
                End If

                If String.Compare(Report.Description, reportEmpty.Description, True) <> 0 Then
                    filterStr += p.AND_Report_Description & sqlEscape(Report.Description) & p.SpaceChar
                End If

                If (Report.ReportType <> reportEmpty.ReportType) Then
                    filterStr += p.AND_Report_RepType & sqlEscape(Report.ReportType) & p.SpaceChar
                End If

                If Report.ReporteX <> reportEmpty.ReporteX Then
                    If filterStr = String.Empty Then
                        filterStr &= p.AND_ReportX & Report.ReporteX
                    Else
                        filterStr &= p.AND_Report_ReporteX & Report.ReporteX
                    End If
                End If

                If (Report.StoredProcedure <> reportEmpty.StoredProcedure) Then
                    If filterStr = String.Empty Then
                        filterStr &= p.AND_TabAlias & sqlEscape(Report.StoredProcedure) & p.SpaceChar
                    Else
                        filterStr += p.AND_Report_StoredProcedure & sqlEscape(Report.StoredProcedure) & p.SpaceChar
                    End If
                End If

                ' A non-empty filter is wrapped with p.ClauseWHERE in front and p.no_Removed
                ' behind. An empty filter is replaced by p.WHERE_no_Removed, so the removal
                ' condition is always present.
                If filterStr <> String.Empty Then
                    filterStr = p.ClauseWHERE & filterStr & p.no_Removed
                Else
                    filterStr = p.WHERE_no_Removed
                End If
                Dim dt As DataTable = SqlHelper.ExecuteDatatable(p.SelectBaseSQLSimpleHelp & filterStr, ConnectionString)

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Starts from an empty array and grows it by one slot per row with ReDim
                    ' Preserve. For n rows the array is reallocated n times, and each new slot
                    ' gets a fresh object holding the integer Id and the trimmed Name.
                    rows = New EntityObjects.CLS_ReportInfo() {}
                    For Each dr As DataRow In dt.Rows
                        ReDim Preserve rows(rows.Length)
                        rows(rows.Length - 1) = New EntityObjects.CLS_ReportInfo
                        rows(rows.Length - 1).Id = CInt(dr(p.UPPER_Id))
                        rows(rows.Length - 1).Name = dr(p.UPPER_Name).ToString.Trim
                    Next
                End If

            Else
                Console.WriteLine(p.ErrorMessage)
            End If
        Catch ex As Exception
            Console.WriteLine(p.Error_Function & ex.TargetSite.Name & p.Error_Trace & ex.Message)
        End Try

        Return rows
    End Function
    ''' <summary>
    ''' Builds the name from SPBaseName, the trimmed upper-cased ReportName, p.DoubleUnderscore and
    ''' the current user's Iniciales, so each user gets a separate procedure per report. If the
    ''' existence query returns any row, p.SP_Replace is used; otherwise p.SP_Create is used.
    ''' Returns the name on success, or an empty string after showing a message box on failure.
    ''' </summary>
    Public Function CreateStoredProcedure(ReportName As String, ReportQuery As String) As String
        Dim tableStoredProcedures As DataTable
        Dim spName As String
        Dim result As String = String.Empty
        Try

            spName = SPBaseName & ReportName.Trim.ToUpper & p.DoubleUnderscore & [GLOBAL].gUsuario.Iniciales
            tableStoredProcedures = SqlHelper.ExecuteDatatable(p.ExistStoredProcedure & sqlEscape(spName) & p.apostrophe & p.ExistStoredProcedureEnd, ConnectionString)

            Dim procedureName As String
            If Not tableStoredProcedures Is Nothing AndAlso tableStoredProcedures.Rows.Count > 0 Then
                procedureName = p.SP_Replace & spName & p.SP_NameEnd
            Else
                procedureName = p.SP_Create & spName & p.SP_NameEnd
            End If

            ' The whole script is concatenated into one statement: a comment block with the
            ' current time, the declaration, the body holding ReportQuery verbatim, two newlines
            ' and the end marker. It runs through SqlHelper without any transaction from this
            ' class.
            SqlHelper.ExecuteNonQuery(p.SP_CommentBegin & p.SP_CreatedOn & Now & p.SP_NewLine & p.CreatedByPROCNASA & p.SP_CommentEnd &
                                      p.SP_Declaration & procedureName & p.SP_ParametersEnd &
                                      p.SP_Body & ReportQuery & p.SP_NewLine & p.SP_NewLine & p.SP_End, ConnectionString)
            result = spName
        Catch ex As Exception
            MessageBox.Show(p.Error_CreateStoredProcedure & ex.TargetSite.Name & p.Error_Trace & ex.Message,
                "Error in CreateStoredProcedure", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Runs p.Simple_Help unchanged and returns whatever table SqlHelper.ExecuteDatatable produces.
    ''' </summary>
    Public Function GetSimpleHelpTable() As DataTable
        Dim sSQL As String = p.Simple_Help

        Return SqlHelper.ExecuteDatatable(sSQL, ConnectionString)

    End Function

    ''' <summary>
    ''' Mirrors ClearQuestions but formats p.SQLCleanReportFileAttach with the given id. It returns
    ''' the scalar and rethrows failures with only their message.
    ''' </summary>
    Public Function CleanReportFileAttach(IdReport As Integer) As Integer
        Try
            Dim isDeleted As Integer = SqlHelper.ExecuteScalar(String.Format(p.SQLCleanReportFileAttach, IdReport), ConnectionString)
            Return isDeleted
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#Region "About IDS and category's localizacion "

    ''' <summary>
    ''' All four parameters are ByVal and are reassigned at once, so the values passed in are
    ''' ignored and the caller's variables stay unchanged; only the returned DataSet carries
    ''' results. Three queries run in sequence and their tables are added to it in that order. Any
    ''' failure propagates to the caller.
    ''' </summary>
    Public Function LoadRelationships(dsTabEst As DataSet, dtTabEstNum As DataTable, dtTabEstDat As DataTable, dtTabEstCve As DataTable) As DataSet
        Try

            dsTabEst = New DataSet(p.TAB_EST)
            dtTabEstNum = New DataTable(p.SINIT_TAB_EST_NUM)
            dtTabEstDat = New DataTable(p.SINIT_TAB_EST_DAT)
            dtTabEstCve = New DataTable(p.SINIT_TAB_EST_CVD)

            dtTabEstNum = SqlHelper.ExecuteDatatable(p.DisabledSINIT_TAB_EST_NUM, ConnectionString)

            dsTabEst.Tables.Add(dtTabEstNum)

            dtTabEstDat = SqlHelper.ExecuteDatatable(p.DisabledSINIT_TAB_EST_DAT, ConnectionString)

            dsTabEst.Tables.Add(dtTabEstDat)

            dtTabEstCve = SqlHelper.ExecuteDatatable(p.DisabledSINIT_Elementos, ConnectionString)

            dsTabEst.Tables.Add(dtTabEstCve)

            Return dsTabEst
        Catch ex As Exception
            Throw ex
        End Try

    End Function

#End Region

End Class
End Namespace
