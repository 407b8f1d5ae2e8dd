-- Brings a eBook database of this layout up to date: creates what is missing.
SET NOCOUNT ON
GO
IF OBJECT_ID('p_Bloques') IS NULL
CREATE TABLE p_Bloques (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Cve_bloq INT NOT NULL,
    Nombre_bloq NVARCHAR(100) NOT NULL,
    NOMBRE_ALT NVARCHAR(128) NULL,
    NOMBRE_DET NVARCHAR(128) NULL
)
GO
IF OBJECT_ID('CONF_BLOQ') IS NULL
CREATE TABLE CONF_BLOQ (
    ID_BLOQ INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Id AS (ID_BLOQ),
    Name NVARCHAR(100) NOT NULL,
    Description NVARCHAR(255) NULL,
    TemplateId INT NULL,
    CreateDate DATETIME NULL,
    CloseDate DATETIME NULL,
    InitialFolio INT NULL,
    ActualFolio INT NULL,
    Status VARCHAR(10) NULL,
    LastUser NVARCHAR(50) NULL,
    LastModification DATETIME NULL,
    Report1 NVARCHAR(255) NULL,
    Report2 NVARCHAR(255) NULL,
    Position INT NULL,
    IsMonthlyBook VARCHAR(5) NULL,
    OptionalProcess NVARCHAR(255) NULL,
    OptionalParameters NVARCHAR(255) NULL,
    MandatoryProcess NVARCHAR(255) NULL,
    MandatoryParameters NVARCHAR(255) NULL,
    IsVirtualBook BIT NULL,
    IsWorkSpace BIT NULL,
    IsInternalBook BIT NULL,
    IsExcelBook BIT NULL,
    PartialName1 NVARCHAR(100) NULL,
    PartialName2 NVARCHAR(100) NULL,
    PartialName3 NVARCHAR(100) NULL,
    PartialName4 NVARCHAR(100) NULL,
    PartialName5 NVARCHAR(100) NULL,
    TaskList1 INT NULL,
    TaskList2 INT NULL,
    Folder NVARCHAR(255) NULL,
    IsForModule BIT NULL,
    ModuleName NVARCHAR(100) NULL,
    ModuleId INT NULL,
    IdObjetoObligatorio INT NULL,
    HeaderTableName NVARCHAR(128) NULL,
    DetailTableName NVARCHAR(128) NULL,
    undidad_industrial NVARCHAR(50) NULL
)
GO
IF OBJECT_ID('CONF_MODULOS') IS NULL
CREATE TABLE CONF_MODULOS (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NAME NVARCHAR(100) NULL
)
GO
IF OBJECT_ID('CONF_CUENTAS') IS NULL
CREATE TABLE CONF_CUENTAS (
    ID_BLOQ INT NULL,
    ORDEN INT NULL,
    humano NVARCHAR(50) NULL,
    mecanico NVARCHAR(50) NULL,
    socc NVARCHAR(50) NULL,
    inicio DATE NULL,
    final DATE NULL,
    minicio DATE NULL,
    mfinal DATE NULL,
    sinicio DATE NULL,
    sfinal DATE NULL
)
GO
IF OBJECT_ID('BLM_BAJA_INACTIVO_CUENTA') IS NULL
CREATE TABLE BLM_BAJA_INACTIVO_CUENTA (
    humano NVARCHAR(50) NULL,
    mecanico NVARCHAR(50) NULL,
    socc NVARCHAR(50) NULL
)
GO
IF OBJECT_ID('CONF_BLOQ_CONCEPTOS') IS NULL
CREATE TABLE CONF_BLOQ_CONCEPTOS (
    BOOKID INT NULL
)
GO
IF OBJECT_ID('LAYOUT_BLOQ') IS NULL
CREATE TABLE LAYOUT_BLOQ (
    ID_BLOQ INT NULL
)
GO
IF OBJECT_ID('SYSTEM_EVENTS') IS NULL
CREATE TABLE SYSTEM_EVENTS (
    ACTIVE BIT NULL,
    ENTITY_REFERENCE INT NULL
)
GO
IF OBJECT_ID('dbo.GetBookId') IS NULL
EXEC ('CREATE FUNCTION dbo.GetBookId (@BookName NVARCHAR(100)) RETURNS INT AS BEGIN RETURN (SELECT TOP 1 ID_BLOQ FROM CONF_BLOQ WHERE Name = @BookName ORDER BY ID_BLOQ) END')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iSpecialEvent_Sist')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iSpecialEvent_Sist', 'Eventos especiales de los libros', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iSpecialEvent_Sist_Enc', 'iSpecialEvent_Sist_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iSpecialEvent_Sist')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iSpecialEvent_Sist'
GO
IF OBJECT_ID('iSpecialEvent_Sist_Enc') IS NULL
CREATE TABLE iSpecialEvent_Sist_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, BookId numeric(9) NULL, ViewId numeric(9) NULL, EventTypeId numeric(9) NULL, xBookDelegateName nvarchar(MAX) NULL, InParameters nvarchar(MAX) NULL, OutParameters nvarchar(MAX) NULL)
GO
IF OBJECT_ID('iSpecialEvent_Sist_Det') IS NULL
CREATE TABLE iSpecialEvent_Sist_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- issue 12: reports (BW_REPORTES, CONF_REPORTES), their questions and attachments, workspace sessions.
IF OBJECT_ID('BW_REPORTES') IS NULL
CREATE TABLE BW_REPORTES (
    BW_REP_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    BW_REP_NOMBRE NVARCHAR(100) NOT NULL,
    BW_REP_DESCRIPCION NVARCHAR(255) NULL,
    BW_REP_TIPOREP INT NULL,
    BW_REP_CONFIGURATION NVARCHAR(MAX) NULL,
    BW_REP_BASICO BIT NULL,
    BW_REP_SQLS NVARCHAR(MAX) NULL,
    BW_REP_REPORTEX BIT NULL,
    BW_REP_BW_ID INT NULL,
    BW_REP_SP NVARCHAR(128) NULL,
    BW_REP_ACTIVO CHAR(1) NULL,
    BW_REP_TPLGEN BIT NULL,
    BW_REP_XLS BIT NULL,
    BW_REP_XML BIT NULL,
    BW_REP_HLP_ID INT NULL,
    BW_REP_ACTUALIZAR_CHK BIT NULL
)
GO
-- Question categories of the reports (CLS_BaseConf_ReportesDAL.HasQuestion).
IF OBJECT_ID('BW_PREGUNTASCORTAS_CAT_PREGUNTA') IS NULL
CREATE TABLE BW_PREGUNTASCORTAS_CAT_PREGUNTA (
    QCC_ID INT NOT NULL,
    QCC_DESCRIPCION NVARCHAR(255) NULL,
    QCC_ACTIVO CHAR(1) NULL
)
GO
-- Files attached to a report of BW_REPORTES (CLS_Conf_ReportesDAL.CleanReportFileAttach).
IF OBJECT_ID('BW_REP_ARCHIVOS') IS NULL
CREATE TABLE BW_REP_ARCHIVOS (
    BW_RA_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    BW_REP_ID INT NOT NULL,
    BW_RA_NOMBRE NVARCHAR(255) NULL,
    BW_RA_DATOS VARBINARY(MAX) NULL
)
GO
-- Questions (prompts) of a report (CLS_ReportQuestionDAL); FIELD_ALIAS names the report procedure's parameter.
IF OBJECT_ID('minetra_report_field') IS NULL
CREATE TABLE minetra_report_field (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FIELD_ALIAS NVARCHAR(100) NULL,
    FILTER_PROMPT NVARCHAR(255) NULL,
    FIELD_TYPE NVARCHAR(50) NULL,
    FIELD_TABLE NVARCHAR(128) NULL,
    FIELD_NAME NVARCHAR(128) NULL,
    COMPARE_OPERATOR NVARCHAR(20) NULL,
    DEFAULT_VALUE NVARCHAR(255) NULL,
    REPORT_ID INT NULL,
    HELP_ID INT NULL,
    EVARIABLE INT NULL,
    IS_REQUIRED BIT NULL,
    READ_ONLY BIT NULL,
    PARENT_FIELD NVARCHAR(100) NULL,
    M_HELP BIT NULL
)
GO
IF OBJECT_ID('minetra_simple_help') IS NULL
CREATE TABLE minetra_simple_help (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NAME NVARCHAR(100) NULL
)
GO
-- Reports of CLS_CONF_REPORTES; CLS_Report reads the same columns as ID_REPORT, REPORT_NAME, BASIC, CR_STATUS and REPORT_SP.
IF OBJECT_ID('CONF_REPORTES') IS NULL
CREATE TABLE CONF_REPORTES (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ID_REPORT AS (Id),
    Nombre NVARCHAR(100) NOT NULL,
    REPORT_NAME AS (Nombre),
    Cadena NVARCHAR(4000) NULL,
    Cadena2 NVARCHAR(4000) NULL,
    Cadena3 NVARCHAR(4000) NULL,
    Basico BIT NULL,
    BASIC AS (Basico),
    SentenciaSQL NVARCHAR(4000) NULL,
    SentenciaSQL2 NVARCHAR(4000) NULL,
    SentenciaSQL3 NVARCHAR(4000) NULL,
    ReporteX BIT NULL,
    Tablero INT NULL,
    StoredProc NVARCHAR(128) NULL,
    REPORT_SP AS (StoredProc),
    Estatus VARCHAR(10) NULL,
    CR_STATUS AS (Estatus),
    Common_Template BIT NULL,
    GenerateXLS BIT NULL,
    GenerateXML BIT NULL,
    IdHelpMail INT NULL
)
GO
-- Parameters of a CONF_REPORTES report's procedure (CLS_Report.UpdateBaseStoredProcedure).
IF OBJECT_ID('CONF_REPORTES_PARAMETROS') IS NULL
CREATE TABLE CONF_REPORTES_PARAMETROS (
    ID_REPORT INT NOT NULL,
    PARAMETER NVARCHAR(50) NULL,
    PARAM_NAME NVARCHAR(100) NULL
)
GO
-- Formulas that use a report as a question (CLS_CONF_REPORTES.HasQuestion).
IF OBJECT_ID('CONF_FORMULS') IS NULL
CREATE TABLE CONF_FORMULS (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ReportId INT NULL,
    Estatus INT NULL
)
GO
-- Saved workspace sessions (CLS_SessWorkSpace): long texts in three 2000-character slices.
IF OBJECT_ID('Sess_WorkSpace') IS NULL
CREATE TABLE Sess_WorkSpace (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    WsReport_Id INT NULL,
    User_Ini NVARCHAR(10) NULL,
    Chain_1 NVARCHAR(2000) NULL,
    Chain_2 NVARCHAR(2000) NULL,
    Chain_3 NVARCHAR(2000) NULL,
    sqlsts_1 NVARCHAR(2000) NULL,
    sqlsts_2 NVARCHAR(2000) NULL,
    sqlsts_3 NVARCHAR(2000) NULL,
    Actual_Prompts NVARCHAR(MAX) NULL,
    Filter_Selection NVARCHAR(MAX) NULL,
    Aditional_Info1 NVARCHAR(MAX) NULL,
    Aditional_Info2 NVARCHAR(MAX) NULL,
    Aditional_Info3 NVARCHAR(MAX) NULL
)
GO
-- Users of the workspace books by login (CLS_WSMAXDETAIL).
IF OBJECT_ID('Gen_Usuarios') IS NULL
CREATE TABLE Gen_Usuarios (
    Codigo NVARCHAR(50) NOT NULL,
    Usuario_ID INT NOT NULL,
    Su_Login NVARCHAR(50) NOT NULL
)
GO
-- Internal catalogues by their letter N (CLS_WSMAXDETAIL.getInternalBookId, CLS_WorkSpace.GetSimpleHelpTable).
IF OBJECT_ID('Gen_Maestro') IS NULL
CREATE TABLE Gen_Maestro (
    id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    N NVARCHAR(10) NULL,
    Descripción NVARCHAR(255) NULL
)
GO
-- Tables of the workspace books by scope ('E' header); CLS_WSMAXDETAIL reads its own.
IF OBJECT_ID('BookTables') IS NULL
CREATE TABLE BookTables (
    Table_name NVARCHAR(128) NOT NULL,
    table_Scope CHAR(1) NOT NULL
)
GO
-- Book WSMaxDetail_Sist: the detail book, view and document-number column of each workspace (CLS_WSMAXDETAIL).
IF OBJECT_ID('WSMaxDetail_Sist') IS NULL
CREATE TABLE WSMaxDetail_Sist (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserCreate_id NVARCHAR(50) NULL,
    Iniciales NVARCHAR(10) NULL,
    WS_id INT NULL,
    DetailBook_id INT NULL,
    DetailView_id INT NULL,
    NumDoc_Column NVARCHAR(128) NULL,
    Reviewed_by NVARCHAR(50) NULL,
    Date_Reviewed DATETIME NULL,
    Confirmed_By NVARCHAR(50) NULL,
    Confirm NVARCHAR(50) NULL,
    Date_Confirmed DATETIME NULL,
    DateUpdate DATETIME NULL
)
GO
IF NOT EXISTS (SELECT 1 FROM BookTables WHERE Table_name = 'WSMaxDetail_Sist')
INSERT INTO BookTables (Table_name, table_Scope) VALUES ('WSMaxDetail_Sist', 'E')
GO
-- Workspaces (CLS_WorkSpace): their names, and the columns of each workspace table with their format.
IF OBJECT_ID('gen_WS_Name') IS NULL
CREATE TABLE gen_WS_Name (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    WorkSpaceName NVARCHAR(100) NOT NULL
)
GO
IF OBJECT_ID('ConfigReportsColumns') IS NULL
CREATE TABLE ConfigReportsColumns (
    table_Name NVARCHAR(128) NOT NULL,
    column_Name NVARCHAR(128) NOT NULL,
    format NVARCHAR(10) NULL
)
GO
-- Records the columns of a workspace table (all, or the one named) in ConfigReportsColumns.
IF OBJECT_ID('SP_Table_Structure') IS NULL
EXEC ('CREATE PROCEDURE SP_Table_Structure @TableName NVARCHAR(128), @ColumnName NVARCHAR(128) = NULL AS BEGIN SET NOCOUNT ON; INSERT INTO ConfigReportsColumns (table_Name, column_Name, format) SELECT @TableName, c.COLUMN_NAME, ''N'' FROM INFORMATION_SCHEMA.COLUMNS c WHERE c.TABLE_NAME = @TableName AND (@ColumnName IS NULL OR c.COLUMN_NAME = @ColumnName) AND NOT EXISTS (SELECT 1 FROM ConfigReportsColumns r WHERE r.table_Name = @TableName AND r.column_Name = c.COLUMN_NAME) END')
GO
-- Drops from ConfigReportsColumns the columns a workspace table no longer has.
IF OBJECT_ID('SP_Update_Structure') IS NULL
EXEC ('CREATE PROCEDURE SP_Update_Structure @TableName NVARCHAR(128), @Value NVARCHAR(128) = NULL AS BEGIN SET NOCOUNT ON; DELETE FROM ConfigReportsColumns WHERE table_Name = @TableName AND column_Name NOT IN (SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @TableName) END')
GO
-- Dashboards (CLS_EFCONF20): NOMREP20 names the board's configuration table, CVEBLOQ20 its query book.
IF OBJECT_ID('EFCONF20') IS NULL
CREATE TABLE EFCONF20 (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DEPTO20 INT NULL,
    NOMBRE20 NVARCHAR(100) NULL,
    NOMREP20 NVARCHAR(128) NULL,
    NUMEMP20 INT NULL,
    CVETIN20 INT NULL,
    MENU20 INT NULL,
    ESTATUS NVARCHAR(10) NULL,
    FORREP20 NVARCHAR(100) NULL,
    CVEBLOQ20 INT NULL,
    RUTAXLS20 NVARCHAR(255) NULL,
    XLSFORMATEADO20 NVARCHAR(255) NULL,
    ATTACH_FORMATER BIT NULL,
    PROCEDURE20 NVARCHAR(128) NULL,
    BLOQDET20 INT NULL,
    VISTADET20 INT NULL,
    COLNUMDOC20 NVARCHAR(128) NULL,
    ALLOWZEROS BIT NULL,
    PROMPT20 NVARCHAR(255) NULL,
    crystalReports NVARCHAR(255) NULL,
    idReportCaroneERP INT NULL,
    maximoDetalleCaroneERP BIT NULL
)
GO
-- The work table of a dashboard's query book: COL_VAR plus "_" and the user's initials (CLS_EFCONF20).
IF OBJECT_ID('EFDT20') IS NULL
CREATE TABLE EFDT20 (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CVEBLOQ20 INT NOT NULL,
    COL_VAR NVARCHAR(100) NOT NULL
)
GO
