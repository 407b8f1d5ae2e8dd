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
-- issue 11: templates, their fields, help tables, views, notes, variables and level configuration.
-- Templates (CLS_CONF_DOC, CLS_Template): ESTATUS 'A' active, 'D' deleted by DeleteLogic.
IF OBJECT_ID('CONF_DOC') IS NULL
CREATE TABLE CONF_DOC (
    CVE_DOC INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TIPO_DOC INT NULL,
    DESC_DOC NVARCHAR(255) NULL,
    ULT_PASW NVARCHAR(50) NULL,
    ULT_ACC DATETIME NULL DEFAULT (GETDATE()),
    ALTO_PNLENC INT NULL,
    REPORTE NVARCHAR(255) NULL,
    PLANTILLA_PADRE INT NULL,
    CVE_BLOQ INT NULL,
    ESTATUS CHAR(1) NULL,
    COMMON_TEMPLATE INT NULL,
    VERSION NVARCHAR(50) NULL
)
GO
-- Views (CLS_VIEW): a view is the template CVE_DOC, listed over the template PLANTILLAPADRE; ESTATUS '1' active.
IF OBJECT_ID('VIEWS') IS NULL
CREATE TABLE VIEWS (
    CVE_DOC INT NOT NULL PRIMARY KEY,
    TIPO_DOC INT NULL,
    DESC_DOC NVARCHAR(255) NULL,
    ULT_PASW NVARCHAR(50) NULL,
    ULT_ACC DATETIME NULL,
    ALTO_PNLENC INT NULL,
    REPORTE NVARCHAR(255) NULL,
    PLANTILLAPADRE INT NULL,
    CVE_BLOQ INT NULL,
    ESTATUS CHAR(1) NULL,
    COMMON_TEMPLATE INT NULL
)
GO
-- Numeric fields of a template (CLS_Doc_Num03).
IF OBJECT_ID('DOC_NUM') IS NULL
CREATE TABLE DOC_NUM (
    Id_Num INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Cve_Doc INT NULL,
    Dato_Num NVARCHAR(255) NULL,
    C_Num INT NULL,
    O_Num NCHAR(1) NULL,
    Coord_X SMALLINT NULL,
    Coord_Y SMALLINT NULL,
    Tipo_Sec NCHAR(1) NULL,
    Idx_Tab SMALLINT NULL,
    Width SMALLINT NULL,
    Nom_Col NVARCHAR(128) NULL,
    Valida NVARCHAR(MAX) NULL,
    Cmp_Padre NVARCHAR(128) NULL,
    Cmp_Filtro NVARCHAR(MAX) NULL,
    Plantilla INT NULL,
    Cmp_Binding NVARCHAR(255) NULL,
    Llave NVARCHAR(10) NULL,
    Tab_Bng INT NULL,
    Oculto NVARCHAR(10) NULL,
    ActualizaCheka NCHAR(1) NULL,
    Unico NCHAR(1) NULL,
    Formula NVARCHAR(MAX) NULL,
    Letra NVARCHAR(10) NULL,
    Ord_Calc INT NULL,
    Solo_Lect NVARCHAR(10) NULL,
    Cmp_Base NCHAR(1) NULL,
    Rel_Def NCHAR(1) NULL,
    Nombre NVARCHAR(128) NULL,
    Documentacion NVARCHAR(MAX) NULL,
    Validacion_Esp NVARCHAR(MAX) NULL,
    Funcion_Esp NVARCHAR(MAX) NULL,
    Funcion_Automatica NVARCHAR(10) NULL,
    Link_Book INT NULL,
    Link_Vista INT NULL,
    DefaultValue NVARCHAR(255) NULL,
    Pag_Index INT NULL,
    Totalizable BIT NULL,
    EntornoVariable INT NULL,
    DisplayFormat NVARCHAR(100) NULL,
    FunctionInParameters NVARCHAR(MAX) NULL,
    FunctionOutParameters NVARCHAR(MAX) NULL
)
GO
-- Key fields of a template (CLS_DOC_CVE02).
IF OBJECT_ID('DOC_CVE') IS NULL
CREATE TABLE DOC_CVE (
    Id_Cve INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Cve_Doc INT NULL,
    Tipo_Sec NCHAR(1) NULL,
    Nom_Col NVARCHAR(128) NULL,
    Dato_Cve NVARCHAR(255) NULL,
    Coord_X INT NULL,
    Coord_Y INT NULL,
    Idx_Tab INT NULL,
    ActualizaCheka NCHAR(1) NOT NULL DEFAULT ('N')
)
GO
-- General fields of a template (CLS_DOC_GRL01, whose SQL is hidden): its properties as columns.
IF OBJECT_ID('DOC_GRL') IS NULL
CREATE TABLE DOC_GRL (
    Id_Dato01 INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Cve_Doc INT NULL,
    Dato_Gen NVARCHAR(255) NULL,
    F_Obs NCHAR(1) NULL,
    C_Dato INT NULL,
    O_Dato NCHAR(1) NULL,
    Coord_X SMALLINT NULL,
    Coord_Y SMALLINT NULL,
    Tipo_Sec NCHAR(1) NULL,
    Longitud SMALLINT NULL,
    Idx_Tab SMALLINT NULL,
    Width SMALLINT NULL,
    Nom_Col NVARCHAR(128) NULL,
    Cmp_Padre NVARCHAR(128) NULL,
    Cmp_Filtro NVARCHAR(MAX) NULL,
    Plantilla INT NULL,
    Cmp_Binding NVARCHAR(255) NULL,
    Llave NVARCHAR(10) NULL,
    Tab_Bng INT NULL,
    Oculto NVARCHAR(10) NULL,
    Unico NCHAR(1) NULL,
    Multiple NCHAR(1) NULL,
    SoloLectura NVARCHAR(10) NULL,
    CmpBase NCHAR(1) NULL,
    Rel_Def NCHAR(1) NULL,
    Nombre NVARCHAR(128) NULL,
    Documentacion NVARCHAR(MAX) NULL,
    ValidacionEsp NVARCHAR(MAX) NULL,
    FuncionEsp NVARCHAR(MAX) NULL,
    FuncionAutomatica NVARCHAR(10) NULL,
    DefaultValue NVARCHAR(255) NULL,
    HourType BIT NULL,
    Multilinea BIT NULL,
    Field_is_Email SMALLINT NULL,
    Page_Index INT NULL,
    EntornoVariable INT NULL,
    DisplayFormat NVARCHAR(100) NULL,
    ActualizaCheka NCHAR(1) NULL,
    FunctionInParameters NVARCHAR(MAX) NULL,
    FunctionOutParameters NVARCHAR(MAX) NULL
)
GO
-- Help-table descriptors (CLS_TAB_EST): TAB_EST_ATIV 1 active, 0 inactive.
IF OBJECT_ID('TAB_EST_DESC') IS NULL
CREATE TABLE TAB_EST_DESC (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TAB_EST_COD NVARCHAR(255) NULL,
    TAB_EST_DESC NVARCHAR(255) NULL,
    TAB_EST_NOME_TAB NVARCHAR(128) NULL,
    TAB_EST_COL_1_CHAV NVARCHAR(128) NULL,
    TAB_EST_COL_2_COD_DESC NVARCHAR(128) NULL,
    TAB_EST_COL_3 NVARCHAR(128) NULL,
    TAB_EST_COL_4 NVARCHAR(128) NULL,
    TAB_EST_COL_5 NVARCHAR(128) NULL,
    TAB_EST_COL_6 NVARCHAR(128) NULL,
    TAB_EST_LABEL_1 NVARCHAR(255) NULL,
    TAB_EST_LABEL_2 NVARCHAR(255) NULL,
    TAB_EST_LABEL_3 NVARCHAR(255) NULL,
    TAB_EST_LABEL_4 NVARCHAR(255) NULL,
    TAB_EST_LABEL_5 NVARCHAR(255) NULL,
    TAB_EST_LABEL_6 NVARCHAR(255) NULL,
    MLTP_BOOK_ID INT NULL,
    TAB_EST_ATIV INT NULL,
    FILTER_ID INT NULL
)
GO
-- Help catalogue (CLS_HELP): ACTIVO 'Y'/'N'; the books a help serves.
IF OBJECT_ID('MINETRA_TAB_EST') IS NULL
CREATE TABLE MINETRA_TAB_EST (
    ID_TAB_EST INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NAME NVARCHAR(255) NULL,
    ABBREV NVARCHAR(50) NULL,
    HEADER1 NVARCHAR(255) NULL,
    ACTIVO NCHAR(1) NULL,
    TABLE_NAME NVARCHAR(128) NULL,
    ID_MULTITABLA INT NULL,
    Field1 NVARCHAR(128) NULL,
    ID_FILTRO_PLANT INT NULL,
    ID_TAB_DICT INT NULL,
    ID_PARENT INT NULL
)
GO
IF OBJECT_ID('MINETRA_TAB_BOOKS') IS NULL
CREATE TABLE MINETRA_TAB_BOOKS (
    ID_TAB_EST INT NOT NULL,
    ID_TABLA INT NOT NULL
)
GO
-- Notes of a document (CLS_NOTAS).
IF OBJECT_ID('MINETRA_NOTAS') IS NULL
CREATE TABLE MINETRA_NOTAS (
    ID_NOTAS INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TABLA NVARCHAR(128) NULL,
    NUM_DOC INT NULL,
    NOTAS NVARCHAR(MAX) NULL
)
GO
-- Notes of a document's field (CLS_NOTAS_CAMPO).
IF SCHEMA_ID('LORVAVEX') IS NULL
EXEC('CREATE SCHEMA LORVAVEX')
GO
IF OBJECT_ID('LORVAVEX.CAT_NOTAS_CAMPO') IS NULL
CREATE TABLE LORVAVEX.CAT_NOTAS_CAMPO (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Cve_Bloq INT NULL,
    Num_Doc INT NULL,
    Campo NVARCHAR(128) NULL,
    Tipo_Sec NCHAR(1) NULL,
    Renglon INT NULL,
    Nota NVARCHAR(MAX) NULL
)
GO
-- Template variables (CLS_Conf_Variablesx): Insert gives the values in this column order, without id.
IF OBJECT_ID('conf_variables2') IS NULL
CREATE TABLE conf_variables2 (
    id INT IDENTITY(1,1) NOT NULL,
    variable NVARCHAR(100) NULL,
    descripcion NVARCHAR(255) NULL,
    tipo_dato NVARCHAR(50) NULL,
    tabladato NVARCHAR(128) NULL,
    campo NVARCHAR(128) NULL,
    comparativo NVARCHAR(20) NULL,
    defvalue NVARCHAR(255) NULL,
    id_conf INT NULL,
    helpid INT NULL,
    environmentvariable INT NULL
)
GO
-- Dashboard level and column configuration (CLS_CONF_NIVEL).
IF OBJECT_ID('t_cfg_nivel') IS NULL
CREATE TABLE t_cfg_nivel (
    id_nivel INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    columna NVARCHAR(128) NULL,
    col_descri NVARCHAR(255) NULL,
    tipo NVARCHAR(50) NULL,
    orden INT NULL,
    tablero INT NULL,
    ocultar BIT NULL,
    ShowPercentage BIT NULL,
    estatus NVARCHAR(10) NULL
)
GO
-- Titles of the templates' contents, by language (CLS_Template.CheckRelatedBookStruct).
IF SCHEMA_ID('software_licenses') IS NULL
EXEC('CREATE SCHEMA software_licenses')
GO
IF OBJECT_ID('software_licenses.internationalization') IS NULL
CREATE TABLE software_licenses.internationalization (
    language NVARCHAR(10) NOT NULL,
    cve_doc NVARCHAR(50) NOT NULL,
    cve_tit NVARCHAR(50) NOT NULL,
    cve_subtit NVARCHAR(50) NULL,
    description NVARCHAR(255) NULL,
    position INT NULL
)
GO
