''' <summary>
''' Named texts of class p read by eBOOK.DataLayer.CLS_Conf_ReportesDAL: the messages and the T-SQL
''' over BW_REPORTES, its questions (minetra_report_field) and its attachments (BW_REP_ARCHIVOS), and
''' the pieces of the usp_RPT_ procedures it generates. Placeholders are those the callers fill.
''' </summary>
Partial Public NotInheritable Class p

    ' Messages
    Public Const Report_Name_Cant_be_empty As String = "El nombre del reporte no puede estar vacío."
    ''' <summary>{0} report name.</summary>
    Public Const Report_Already_Exist As String = "Ya existe un reporte con el nombre '{0}'."
    Public Const ErrorMessage As String = "El reporte no puede ser nulo."
    Public Const Error_Function As String = "Error en "
    Public Const Error_Trace As String = ": "
    Public Const Error_CreateStoredProcedure As String = "No se pudo crear el procedimiento almacenado. "

    ' Report and question queries
    ''' <summary>{0} escaped name; 1 when an active report has that name.</summary>
    Public Const SQLReportExist As String = "SELECT COUNT(*) FROM BW_REPORTES WHERE BW_REP_NOMBRE = '{0}' AND BW_REP_ACTIVO = 'A'"
    ''' <summary>{0} report id; the number of questions deleted.</summary>
    Public Const SQLClearQuestions As String = "DELETE FROM minetra_report_field WHERE REPORT_ID = {0}; SELECT @@ROWCOUNT"
    ''' <summary>{0} report id; the report's questions, their type and the name of their parameter.</summary>
    Public Const SQlser_ReadStoredParameters As String = "SELECT FIELD_TYPE AS QUESTION_STRING, FIELD_ALIAS AS SHORT_DESCRIPTION FROM minetra_report_field WHERE REPORT_ID = {0} ORDER BY ID"
    ''' <summary>{0} report id; the number of attachments deleted.</summary>
    Public Const SQLCleanReportFileAttach As String = "DELETE FROM BW_REP_ARCHIVOS WHERE BW_REP_ID = {0}; SELECT @@ROWCOUNT"
    ''' <summary>{0} procedure prefix, {1} report name, {2} report id; records the report's procedure and gives the rows changed.</summary>
    Public Const UpdateAccessGroup As String = "UPDATE BW_REPORTES SET BW_REP_SP = '{0}' + UPPER(LTRIM(RTRIM(BW_REP_NOMBRE))) WHERE BW_REP_ID = {2}; SELECT @@ROWCOUNT"

    ' Question types (FIELD_TYPE, upper case)
    Public Const _Type_Text As String = "TEXT"
    Public Const _Type_Select As String = "SELECT"
    Public Const _Type_CheckBox As String = "CHECKBOX"
    Public Const _Type_Date As String = "DATE"

    ' Parameters of the report procedure: {0} delimiter or "", {1} parameter name
    Public Const ParamsDelimiter As String = ", "
    Public Const SPQuestionDeclaration As String = "{0}@{1} NVARCHAR(4000) = NULL"
    Public Const SPQuestionDeclaration_ID As String = "{0}@{1} INT = NULL"
    Public Const SPQuestionDeclaration_CheckBox As String = "{0}@{1} BIT = 0"
    Public Const SPQuestionDeclaration_DATE As String = "{0}@{1} DATETIME = NULL"

    ' The report procedure (UpdateBaseStoredProcedure): one batch that creates or alters it
    Public Const SQLFindSP_Name As String = "SELECT COUNT(*) FROM sysobjects WHERE xtype = 'P' AND name = 'usp_RPT_"
    Public Const SQLFindApostrofe As String = "'"
    ''' <summary>{0} prefix, {1} upper-case report name.</summary>
    Public Const SPBaseName_SP As String = "[dbo].[{0}{1}]"
    Public Const SPBaseName_RPT As String = "[dbo].[{0}{1}]"
    Public Const SPBaseName_StoredProcedure As String = "{0}{1}"
    Public Const DROP_Procedure As String = "-- CREATE OR ALTER replaces the procedure of a previous version"
    ''' <summary>{0} date of generation.</summary>
    Public Const CreateProcedureHeader As String = "-- Generated: {0}"
    Public Const CreateProcedureCreateOrReplace As String = "CREATE OR ALTER"
    Public Const CreateProcedureParametersBegin As String = "PROCEDURE"
    Public Const CreateProcedureParametersEnd As String = "AS"
    Public Const CreateProcedureBody As String = "BEGIN"
    Public Const CreateProcedureSemicolon As String = "END"

    ' FindBy over BW_REPORTES: each condition's value is closed by SpaceChar
    ''' <summary>{0} the conditions, starting with SelectBaseSQLW.</summary>
    Public Const SelectBaseSQL As String = "SELECT * FROM BW_REPORTES{0} ORDER BY BW_REP_NOMBRE"
    Public Const SelectBaseSQLW As String = " WHERE BW_REP_ACTIVO = 'A'"
    Public Const AND_Report_Id As String = " AND BW_REP_ID = "
    Public Const AND_Report_Name As String = " AND BW_REP_NOMBRE = '"
    Public Const AND_Report_Description As String = " AND BW_REP_DESCRIPCION = '"
    Public Const AND_Report_RepType As String = " AND BW_REP_TIPOREP = '"
    Public Const AND_Report_ReporteX As String = " AND BW_REP_REPORTEX = "
    Public Const AND_Report_StoredProcedure As String = " AND BW_REP_SP = '"
    Public Const SpaceChar As String = "' "

    ' Simple help over BW_REPORTES: the first condition has no AND
    Public Const AND_ReportId As String = " BW_REP_ID = "
    Public Const AND_ReportName As String = " BW_REP_NOMBRE = '"
    Public Const AND_ReportX As String = " BW_REP_REPORTEX = "
    Public Const AND_TabAlias As String = " BW_REP_SP = '"
    Public Const ClauseWHERE As String = " WHERE "
    Public Const no_Removed As String = " AND BW_REP_ACTIVO = 'A'"
    Public Const WHERE_no_Removed As String = " WHERE BW_REP_ACTIVO = 'A'"
    Public Const SelectBaseSQLSimpleHelp As String = "SELECT BW_REP_ID AS ID, BW_REP_NOMBRE AS NAME FROM BW_REPORTES"
    Public Const UPPER_Id As String = "ID"
    Public Const UPPER_Name As String = "NAME"
    Public Const Simple_Help As String = "SELECT BW_REP_ID AS ID, BW_REP_NOMBRE AS NAME FROM BW_REPORTES WHERE BW_REP_ACTIVO = 'A' ORDER BY BW_REP_NOMBRE"

    ' A procedure from a query (CreateStoredProcedure)
    Public Const DoubleUnderscore As String = "__"
    Public Const ExistStoredProcedure As String = "SELECT name FROM sysobjects WHERE name = '"
    Public Const apostrophe As String = "'"
    Public Const ExistStoredProcedureEnd As String = " AND xtype = 'P'"
    Public Const SP_Replace As String = "ALTER PROCEDURE [dbo].["
    Public Const SP_Create As String = "CREATE PROCEDURE [dbo].["
    Public Const SP_NameEnd As String = "]"
    Public Const SP_CommentBegin As String = "/* "
    Public Const SP_CreatedOn As String = "Created: "
    Public Const SP_NewLine As String = vbCrLf
    Public Const CreatedByPROCNASA As String = "Generated from a report query"
    Public Const SP_CommentEnd As String = " */" & vbCrLf
    Public Const SP_Declaration As String = ""
    Public Const SP_ParametersEnd As String = vbCrLf & "AS" & vbCrLf
    Public Const SP_Body As String = "BEGIN" & vbCrLf
    Public Const SP_End As String = "END"

    ' Help tables of the report designer (LoadRelationships)
    Public Const TAB_EST As String = "TAB_EST"
    Public Const SINIT_TAB_EST_NUM As String = "SINIT_TAB_EST_NUM"
    Public Const SINIT_TAB_EST_DAT As String = "SINIT_TAB_EST_DAT"
    Public Const SINIT_TAB_EST_CVD As String = "SINIT_TAB_EST_CVD"
    Public Const DisabledSINIT_TAB_EST_NUM As String = "SELECT * FROM TAB_EST_DESC WHERE TAB_EST_ATIV = 0 AND ISNUMERIC(TAB_EST_COD) = 1"
    Public Const DisabledSINIT_TAB_EST_DAT As String = "SELECT * FROM TAB_EST_DESC WHERE TAB_EST_ATIV = 0 AND ISDATE(TAB_EST_COD) = 1"
    Public Const DisabledSINIT_Elementos As String = "SELECT * FROM TAB_EST_DESC WHERE TAB_EST_ATIV = 0"

End Class
