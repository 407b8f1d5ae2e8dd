' Manages report definitions and the SQL Server stored procedures generated from them. CLS_Report
' extends CLS_CONF_REPORTES. Its Insert first has ValidateConstrains check that the name is not
' blank and not already taken by an object carrying the SPBaseName prefix.
' UpdateBaseStoredProcedure later turns the report's rows in CONF_REPORTES_PARAMETROS, plus its
' SentenciaSql text, into a CREATE or ALTER PROCEDURE script that it runs in a transaction. FindBy
' and SimpleHelp_findBy build a WHERE clause from whichever properties of a sample object differ
' from a freshly constructed one, while CreateStoredProcedure and GetSimpleHelpTable are shared
' helpers over the same system connection string.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports System.Text
Imports System.Data.SqlClient
Imports System.Windows.Forms

Namespace eBOOK.DataLayer
    Partial Public Class CLS_Report
        Inherits CLS_CONF_REPORTES

        ''' <summary>
        ''' Prefix for every generated report procedure name; ValidateConstrains,
        ''' UpdateBaseStoredProcedure and CreateStoredProcedure all prepend it to the upper-cased
        ''' report name.
        ''' </summary>
        Public Const SPBaseName As String = "usp_RPT_"

        ''' <summary>
        ''' Either returns True or throws; it never returns False. It rejects a blank Nombre, and
        ''' also a Nombre whose procedure (SPBaseName plus the upper-cased Nombre) already exists.
        ''' </summary>
        Private Function ValidateConstrains() As Boolean
            Try
                If Nombre.Trim = String.Empty Then
                    Throw New Exception("El Nombre del Stored Procedure no puede estar vacio")
                End If

                Dim lsSql As String

                ' Builds the name the same way UpdateBaseStoredProcedure does, with quotes doubled
                ' for the literal; for example Nombre " o'brien " is searched as usp_RPT_O''BRIEN.
                lsSql = String.Format("SELECT count(*) FROM SYSOBJECTS WHERE NAME = '{0}{1}'", SPBaseName, Nombre.Trim.ToUpper.Replace("'", "''"))
                ' Only a count of exactly 1 is rejected, and the query has no XTYPE filter, so a
                ' table or view with that name is matched as well as a procedure.
                If CInt(SQLDisconectedSchema.ExecuteScalar(lsSql, CONFIG.SystemConnectionString)) = 1 Then
                    Throw New Exception("Ya existe un Procedimiento Almacenado Basado en este reporte.")
                End If

                Return True
            Catch ex As Exception
                ' Every failure, including the two validation messages above, is rethrown as a
                ' plain Exception with the method name prefixed, so callers see text such as
                ' "ValidateConstrains: El Nombre del Stored Procedure no puede estar vacio".
                Dim msg As String = "ValidateConstrains: " & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Validation runs before the base insert; a rejected name surfaces as the exception from
        ''' ValidateConstrains, and MyBase.Insert is not reached.
        ''' </summary>
        Public Overrides Function Insert() As Integer
            If ValidateConstrains() Then
                Return MyBase.Insert()
            End If
        End Function

        ''' <summary>
        ''' Regenerates the procedure named SPBaseName plus the upper-cased Nombre from this
        ''' report's parameter rows and SentenciaSql. Id must identify the saved report because
        ''' parameter rows are read by ID_REPORT, and Nombre must be set because it names the
        ''' procedure.
        ''' </summary>
        Public Sub UpdateBaseStoredProcedure()
            Dim sbParameters = New StringBuilder
            Dim sbSql = New StringBuilder
            Try

                Dim lsSQL As String = String.Format("SELECT * FROM CONF_REPORTES_PARAMETROS WHERE ID_REPORT = {0}", Id)
                Dim liNext As Integer
                Dim ldtData As DataTable
                Dim lRow As DataRow
                Dim lsType As String
                Dim lsEndQuery As String

                ldtData = SQLDisconectedSchema.ExecuteDatatable(lsSQL, CONFIG.SystemConnectionString)
                If Not ldtData Is Nothing Then
                    If ldtData.Rows.Count > 0 Then
                        For Each lRow In ldtData.Rows

                            ' Rows with a blank PARAMETER type are skipped, and a type outside the
                            ' four cases below adds nothing to the parameter list.
                            If lRow("PARAMETER").ToString.Trim = String.Empty Then Continue For

                            lsType = lRow("PARAMETER").ToString.Trim.ToUpper
                            Select Case lsType
                                Case "DATE"
                                    ' The leading separator is ", " only once the builder already
                                    ' holds a parameter. A DATE row named FECHA followed by a
                                    ' CADENAS row named CLIENTE gives "@BEGINFECHA DATETIME,
                                    ' @ENDFECHA DATETIME, @CLIENTE NVARCHAR(4000)".
                                    sbParameters.AppendFormat("{0}@BEGIN{1} DATETIME, @END{1} DATETIME", IIf(sbParameters.ToString.Trim <> String.Empty, ", ", String.Empty), lRow("PARAM_NAME").ToString.Trim)
                                Case "ENTEROS"
                                    ' An ENTEROS row contributes a pair of integers; PARAM_NAME
                                    ' EDAD yields "@EDADB INT, @EDADA INT".
                                    sbParameters.AppendFormat("{0}@{1}B INT, @{1}A INT", IIf(sbParameters.ToString.Trim <> String.Empty, ", ", String.Empty), lRow("PARAM_NAME").ToString.Trim)
                                Case "CADENAS"
                                    sbParameters.AppendFormat("{0}@{1} NVARCHAR(4000)", IIf(sbParameters.ToString.Trim <> String.Empty, ", ", String.Empty), lRow("PARAM_NAME").ToString.Trim)
                                Case "MULTI_LIST"
                                    ' MULTI_LIST is declared exactly like CADENAS, as a single
                                    ' NVARCHAR(4000) parameter.
                                    sbParameters.AppendFormat("{0}@{1} NVARCHAR(4000)", IIf(sbParameters.ToString.Trim <> String.Empty, ", ", String.Empty), lRow("PARAM_NAME").ToString.Trim)
                            End Select
                        Next
                    End If
                End If

                ' The XTYPE = 'P' filter counts only stored procedures, and that count decides
                ' between ALTER and CREATE below.
                lsSQL = "SELECT COUNT(*) FROM SYSOBJECTS WHERE NAME = 'usp_RPT_" & Nombre.Trim.ToUpper.Replace("'", "''") & "' AND XTYPE = 'P'"
                liNext = CInt(SQLDisconectedSchema.ExecuteScalar(lsSQL, CONFIG.SystemConnectionString))

                If liNext = 1 Then
                    ' Closing brackets are doubled so that the name stays inside one bracketed
                    ' identifier; Nombre "a]b" becomes [usp_RPT_A]]B].
                    lsEndQuery = String.Format("ALTER PROCEDURE [{0}{1}]", SPBaseName.Replace("]", "]]"), Nombre.Trim.ToUpper.Replace("]", "]]"))
                Else
                    lsEndQuery = String.Format("CREATE PROCEDURE [{0}{1}]", SPBaseName.Replace("]", "]]"), Nombre.Trim.ToUpper.Replace("]", "]]"))
                End If

                ' The script is laid out as a comment stamped with the current time, then the
                ' CREATE or ALTER header, then the parameter list when there is one, then
                ' SentenciaSql between BEGIN and END.
                sbSql.AppendLine(String.Format("/*UPDATE DATE: {0}*/", Now))
                sbSql.AppendLine(lsEndQuery)
                If sbParameters.ToString.Trim <> String.Empty Then
                    sbSql.AppendLine(sbParameters.ToString)
                End If
                sbSql.AppendLine("AS")
                sbSql.AppendLine("BEGIN")
                sbSql.Append(SentenciaSql)
                sbSql.AppendLine()
                sbSql.AppendLine("END")

                ' The DDL and the follow-up lookup share one connection and one ReadCommitted
                ' transaction, so the lookup sees the procedure just created or altered.
                Using lSqlCnx As New SqlClient.SqlConnection(CONFIG.SystemConnectionString)
                    lSqlCnx.Open()
                    Dim lSqlTx As SqlClient.SqlTransaction = lSqlCnx.BeginTransaction(IsolationLevel.ReadCommitted)
                    Try
                        Using lSqlCmd As New SqlCommand(sbSql.ToString, lSqlCnx, lSqlTx)
                            lSqlCmd.ExecuteNonQuery()
                        End Using
                        ' Reads the procedure's object ID back into liNext inside the same
                        ' transaction.
                        lsSQL = String.Format("SELECT ID FROM SYSOBJECTS WHERE NAME = '{0}{1}' AND XTYPE = 'P'", SPBaseName, Nombre.Replace("'", "''"), Id)
                        Using lSqlCmd As New SqlCommand(lsSQL, lSqlCnx, lSqlTx)
                            liNext = CInt(lSqlCmd.ExecuteScalar)
                        End Using
                    Finally
                        ' The outcome is decided here from liNext: a negative value rolls back,
                        ' and any other value commits.
                        If liNext < 0 Then
                            lSqlTx.Rollback()
                        Else
                            lSqlTx.Commit()
                        End If
                        If lSqlCnx IsNot Nothing Then lSqlCnx.Close()
                    End Try
                End Using
            Catch ex As Exception
                ' Errors from any step, including SQL errors in the generated script, reach the
                ' caller as a plain Exception prefixed with the method name.
                Dim msg As String = "UpdateBaseStoredProcedure: " & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Sub

#Region "Searchs"

        ''' <summary>
        ''' Query-by-example search: each property of Reporte that differs from a new CLS_Report
        ''' adds an AND condition. Matching IDs come back ordered by REPORT_NAME, each passed to the
        ''' CLS_Report(id) constructor. When no rows match, the result is Nothing rather than an
        ''' empty array.
        ''' </summary>
        Public Shared Function FindBy(Reporte As CLS_Report) As CLS_Report()
            Dim lsWhereCondition As String = String.Empty
            Dim larrReportes() As CLS_Report
            Dim larrReportesDS As DataTable
            Dim lReportesAListar() As CLS_Report = Nothing

            Try
                ' A Nothing argument is an error here, unlike in SimpleHelp_findBy, and surfaces
                ' through the catch block with the "ERROR: " prefix.
                If Reporte Is Nothing Then
                    Throw New Exception("El Objeto 'Retail' es nulo, proporciona un Objeto de este tipo con las propiedades a usar como parámetro")
                Else
                    Dim lObjVarDefault As New CLS_Report
                    With Reporte
                        ' Boolean filters are written as 1 or 0 and are used only when they differ
                        ' from the default object's value.
                        If .Basico <> lObjVarDefault.Basico Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " BASIC = " & IIf(Reporte.Basico, 1, 0)
                            Else
                                lsWhereCondition &= " AND BASIC = " & IIf(Reporte.Basico, 1, 0)
                            End If
                        End If
                        If .Common_Template <> lObjVarDefault.Common_Template Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " COMMON_TEMPLATE = " & IIf(Reporte.Common_Template, 1, 0)
                            Else
                                lsWhereCondition &= " AND COMMON_TEMPLATE = " & IIf(Reporte.Common_Template, 1, 0)
                            End If
                        End If
                        ' CR_STATUS is appended with no default comparison, so Estatus always
                        ' filters the results, even when it holds its default value.
                        If lsWhereCondition.Trim = String.Empty Then
                            lsWhereCondition &= " CR_STATUS = '" & Replace(Reporte.Estatus, "'", "''") & "'"
                        Else
                            lsWhereCondition &= " AND CR_STATUS = '" & Replace(Reporte.Estatus, "'", "''") & "'"
                        End If
                        If .Id <> lObjVarDefault.Id Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " ID_REPORT = " & CStr(Reporte.Id)
                            Else
                                lsWhereCondition &= " AND ID_REPORT = " & CStr(Reporte.Id)
                            End If
                        End If
                        ' The difference test trims and ignores case, but the literal sent to SQL
                        ' is the untrimmed Nombre with quotes doubled.
                        If .Nombre.Trim.ToUpper <> lObjVarDefault.Nombre.Trim.ToUpper Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " REPORT_NAME = '" & Reporte.Nombre.Replace("'", "''") & "'"
                            Else
                                lsWhereCondition &= " AND REPORT_NAME = '" & Reporte.Nombre.Replace("'", "''") & "'"
                            End If
                        End If
                        If .ReporteX <> lObjVarDefault.ReporteX Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " REPORTEX = " & CStr(Reporte.ReporteX)
                            Else
                                lsWhereCondition &= " AND REPORTEX = " & CStr(Reporte.ReporteX)
                            End If
                        End If
                        If .StoredProc.Trim.ToUpper <> lObjVarDefault.StoredProc.Trim.ToUpper Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " REPORT_SP = '" & Reporte.StoredProc.Replace("'", "''") & "'"
                            Else
                                lsWhereCondition &= " AND REPORT_SP = '" & Reporte.StoredProc.Replace("'", "''") & "'"
                            End If
                        End If
                        ' Because CR_STATUS is always appended above, this branch always yields a
                        ' WHERE clause.
                        If lsWhereCondition.Trim <> String.Empty Then
                            lsWhereCondition = " WHERE " & lsWhereCondition & " "
                        Else
                            lsWhereCondition = String.Empty
                        End If
                    End With

                    larrReportesDS = SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT ID_REPORT FROM CONF_REPORTES {0} ORDER BY REPORT_NAME ASC", lsWhereCondition), CONFIG.SystemConnectionString)

                    If Not larrReportesDS Is Nothing Then
                        If larrReportesDS.Rows.Count > 0 Then
                            larrReportes = New CLS_Report() {}
                            For Each lRowDR As DataRow In larrReportesDS.Rows
                                ' The array grows by one slot per row; three rows take it through
                                ' lengths 1, 2 and 3, and each new slot is filled at index Length
                                ' - 1.
                                ReDim Preserve larrReportes(larrReportes.Length)
                                larrReportes(larrReportes.Length - 1) = New CLS_Report(CInt(lRowDR("ID_REPORT")))
                            Next
                            Return larrReportes
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Failures are logged to the console and rethrown with only an "ERROR: " prefix.
                Dim msg As String = String.Format("ERROR: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try

            Return lReportesAListar

        End Function

        ''' <summary>
        ''' Uses the same filter rules as FindBy but returns light objects holding only Id and
        ''' Nombre, with no ordering. It never throws: a Nothing argument or any failure is only
        ''' written to the console, and the result is Nothing.
        ''' </summary>
        Public Shared Function SimpleHelp_findBy(Report As CLS_Report) As CLS_Report()
            Dim lsWhereCondition As String = String.Empty
            Dim larrReports() As CLS_Report
            Dim larrReportsDS As DataTable
            Dim lReportsAListar() As CLS_Report = Nothing

            Try

                If Report Is Nothing Then
                    Console.WriteLine("El Objeto 'Retail' es nulo, proporciona un Objeto de este tipo con las propiedades a usar como parámetro")
                Else
                    Dim lObjVarDefault As New CLS_Report
                    With Report
                        If .Basico <> lObjVarDefault.Basico Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " BASIC = " & IIf(Report.Basico, 1, 0)
                            Else
                                lsWhereCondition &= " AND BASIC = " & IIf(Report.Basico, 1, 0)
                            End If
                        End If
                        If .Common_Template <> lObjVarDefault.Common_Template Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " COMMON_TEMPLATE = " & IIf(Report.Common_Template, 1, 0)
                            Else
                                lsWhereCondition &= " AND COMMON_TEMPLATE = " & IIf(Report.Common_Template, 1, 0)
                            End If
                        End If
                        If lsWhereCondition.Trim = String.Empty Then
                            lsWhereCondition &= " CR_STATUS = '" & Replace(Report.Estatus, "'", "''") & "'"
                        Else
                            lsWhereCondition &= " AND CR_STATUS = '" & Replace(Report.Estatus, "'", "''") & "'"
                        End If
                        If .Id <> lObjVarDefault.Id Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " ID_REPORT = " & CStr(Report.Id)
                            Else
                                lsWhereCondition &= " AND ID_REPORT = " & CStr(Report.Id)
                            End If
                        End If
                        If .Nombre.Trim.ToUpper <> lObjVarDefault.Nombre.Trim.ToUpper Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " REPORT_NAME = '" & Report.Nombre.Replace("'", "''") & "'"
                            Else
                                lsWhereCondition &= " AND REPORT_NAME = '" & Report.Nombre.Replace("'", "''") & "'"
                            End If
                        End If
                        If .ReporteX <> lObjVarDefault.ReporteX Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " REPORTEX = " & CStr(Report.ReporteX)
                            Else
                                lsWhereCondition &= " AND REPORTEX = " & CStr(Report.ReporteX)
                            End If
                        End If
                        If .StoredProc.Trim.ToUpper <> lObjVarDefault.StoredProc.Trim.ToUpper Then
                            If lsWhereCondition.Trim = String.Empty Then
                                lsWhereCondition &= " REPORT_SP = '" & Report.StoredProc.Replace("'", "''") & "'"
                            Else
                                lsWhereCondition &= " AND REPORT_SP = '" & Report.StoredProc.Replace("'", "''") & "'"
                            End If
                        End If
                        If lsWhereCondition.Trim <> String.Empty Then
                            lsWhereCondition = " WHERE " & lsWhereCondition & " "
                        Else
                            lsWhereCondition = String.Empty
                        End If
                    End With

                    ' Queries through SqlHelper rather than SQLDisconectedSchema and fetches the
                    ' name with the ID, so no per-row constructor lookup is needed.
                    larrReportsDS = SqlHelper.ExecuteDatatable("SELECT ID_REPORT, REPORT_NAME FROM CONF_REPORTES " & lsWhereCondition, CONFIG.SystemConnectionString)

                    If Not larrReportsDS Is Nothing Then
                        If larrReportsDS.Rows.Count > 0 Then
                            larrReports = New CLS_Report() {}
                            For Each lRowDR As DataRow In larrReportsDS.Rows
                                ReDim Preserve larrReports(larrReports.Length)
                                ' Each result starts as a default object; only Id and the trimmed
                                ' REPORT_NAME are set on it.
                                larrReports(larrReports.Length - 1) = New CLS_Report
                                larrReports(larrReports.Length - 1).Id = CInt(lRowDR("ID_REPORT"))
                                larrReports(larrReports.Length - 1).Nombre = lRowDR("REPORT_NAME").ToString.Trim
                            Next
                            Return larrReports
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The log line names the method where the exception was raised, taken from
                ' TargetSite.
                Console.WriteLine("ERROR: " & ex.TargetSite.Name & ": " & ex.Message)
            End Try

            Return lReportsAListar

        End Function


#End Region

#Region "Functions"

        ''' <summary>
        ''' Builds a procedure name from SPBaseName, the trimmed upper-cased ReportName, an
        ''' underscore and the current user's Iniciales; " ventas " with Iniciales ABC gives
        ''' usp_RPT_VENTAS_ABC. It returns that name on success, or an empty string after showing an
        ''' error box.
        ''' </summary>
        Public Shared Function CreateStoredProcedure(ReportName As String, ReportQuery As String) As String
            Dim lReportSPName As String = String.Empty
            Try
                Dim lStoredProcedureName As String = SPBaseName & ReportName.Trim.ToUpper & "_" & gUsuario.Iniciales

                ' Looks for the most recently created procedure whose name starts with the built
                ' name, taking the highest object id first.
                Dim ldt = SqlHelper.ExecuteDatatable(String.Concat("SELECT top 1 name  from sysobjects Where xtype like 'P' AND name like '" & lStoredProcedureName.Replace("'", "''") & "%'",
                                                                    " order by id desc"), CONFIG.SystemConnectionString)

                ' The existence-check text is chosen by whether that lookup returned a row; both
                ' variants test sysobjects for the built name.
                Dim lsStoredProcedureDropper As String
                If Not ldt Is Nothing Then
                    If ldt.Rows.Count > 0 Then
                        lsStoredProcedureDropper = "if exists (select name from sysobjects where name like '" & lStoredProcedureName.Replace("'", "''") & "')"
                    Else
                        lsStoredProcedureDropper = "if exists (select * from sysobjects where name like '" & lStoredProcedureName.Replace("'", "''") & "')"
                    End If
                Else
                    lsStoredProcedureDropper = "if exists (select * from sysobjects where name like '" & lStoredProcedureName.Replace("'", "''") & "')"
                End If

                ' The nested Concat calls build one command text in this order: SET NOCOUNT ON and
                ' SET ANSI_NULLS ON separated by GO lines, the update-date comment, the existence
                ' check, "create procedure", " AS", BEGIN, ReportQuery and END. The whole text is
                ' sent in a single ExecuteNonQuery call.
                SqlHelper.ExecuteNonQuery(String.Concat(
                                            String.Concat(
                                                String.Concat(
                                                    String.Concat(
                                                        String.Concat(
                                                            String.Concat(
                                                                String.Concat(
                                                                    String.Concat(
                                                                        String.Concat("SET NOCOUNT ON" & vbCrLf _
                                                                                      & "GO" & vbCrLf _
                                                                                      & "SET ANSI_NULLS ON" & vbCrLf _
                                                                                      & "GO" & vbCrLf _
                                                                                      & "/*UPDATE DATE: " & Now & vbCrLf,
                                                                                      "*/" & vbCrLf),
                                                                        "GO"),
                                                                    vbCrLf),
                                                                lsStoredProcedureDropper),
                                                            vbCrLf & "create procedure "),
                                                        " AS" & vbCrLf & "BEGIN" & vbCrLf),
                                                    ReportQuery, vbCrLf),
                                                vbCrLf),
                                            "END"), CONFIG.SystemConnectionString)

                lReportSPName = lStoredProcedureName
            Catch ex As Exception
                ' Errors are shown to the user in a message box rather than rethrown, so callers
                ' detect failure only through the empty return value.
                MessageBox.Show("ERROR: " & ex.TargetSite.Name & ": " & ex.Message, "Creando Stored Procedure", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            Return lReportSPName
        End Function


        ''' <summary>
        ''' Returns the ID and name of reports whose CR_STATUS is '1', or rethrows after logging to
        ''' the console; the result is preset to Nothing before the query runs.
        ''' </summary>
        Public Shared Function GetSimpleHelpTable() As DataTable
            GetSimpleHelpTable = Nothing
            Try
                GetSimpleHelpTable = SqlHelper.ExecuteDatatable("SELECT ID_REPORT, REPORT_NAME FROM CONF_REPORTES AS CAT WHERE (CR_STATUS = '1')", CONFIG.SystemConnectionString)
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
                Throw ex
            End Try
        End Function

#End Region

    End Class
End Namespace
