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
-- issue 13: attachments, session variables, subsets and the document book
-- Files attached to a record of a program section (eBOOK.DataLayer.CLS_FileAttach).
IF OBJECT_ID('FileAttach') IS NULL
CREATE TABLE FileAttach (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FileName NVARCHAR(255) NULL,
    FileSize REAL NULL,
    FileData VARBINARY(MAX) NULL,
    ContentType NVARCHAR(100) NULL,
    ProgramSec NVARCHAR(50) NULL,
    IdSec INT NULL,
    AttachDate DATETIME NULL DEFAULT (getdate())
)
GO
-- Generated report files (CLS_FileAttach.UpdatedbEf_TempCrystal).
IF OBJECT_ID('bd_ef_TempCrystal') IS NULL
CREATE TABLE bd_ef_TempCrystal (
    Id INT NOT NULL PRIMARY KEY,
    FilePDF VARBINARY(MAX) NULL
)
GO
-- A file attached to one field of one row of a book (CLS_FileFieldAttachmentDAO).
IF OBJECT_ID('FNFIELD_ATTACH') IS NULL
CREATE TABLE FNFIELD_ATTACH (
    FFIE_INDEX_ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FFIE_FILE_NAME NVARCHAR(255) NULL,
    FFIE_FILE_SIZE REAL NULL,
    FFIE_FILE_DATA VARBINARY(MAX) NULL,
    FFIE_CONTENT_TYPE NVARCHAR(100) NULL,
    FFIE_BOOK INT NOT NULL,
    FFIE_SRCTYP CHAR(1) NOT NULL,
    FFIE_ROW_ID INT NOT NULL,
    FFIE_FIELD_NAME NVARCHAR(128) NOT NULL,
    MODIFYING_USER NVARCHAR(6) NULL
)
GO
-- Saved work sessions and their variables (Pok_SessVars: CLS_SESSVARS_HDR, CLS_SESSVARS_DET).
IF SCHEMA_ID('bdg') IS NULL
EXEC ('CREATE SCHEMA bdg')
GO
IF OBJECT_ID('bdg.dg_session') IS NULL
CREATE TABLE bdg.dg_session (
    session_id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    create_date DATETIME NULL DEFAULT (getdate()),
    session_status SMALLINT NULL,
    create_user NVARCHAR(50) NULL
)
GO
IF OBJECT_ID('bdg.dg_session_variables') IS NULL
CREATE TABLE bdg.dg_session_variables (
    session_id INT NOT NULL,
    var_name NVARCHAR(100) NOT NULL,
    var_value NVARCHAR(MAX) NULL,
    PRIMARY KEY (session_id, var_name)
)
GO
-- Internal book SubSet_Sist (CLS_Subset): a subset is a document (Id is its NUM_DOC), its
-- processes are the document's detail rows (ID is their document's NUM_DOC).
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'SubSet_Sist')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('SubSet_Sist', 'Configuracion de los subsets', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'SubSet_Sist_Enc', 'SubSet_Sist_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'SubSet_Sist')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'SubSet_Sist'
GO
IF OBJECT_ID('SubSet_Sist_Enc') IS NULL
CREATE TABLE SubSet_Sist_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL,
    Id AS (NUM_DOC), Clave nvarchar(50) NULL, Titulo nvarchar(255) NULL, Origen_Tipo int NULL, Origen_Id int NULL, Filtro_Id int NULL, Permitir_Altas int NULL, Permitir_Edicion int NULL, BotonExcel int NULL, MultiSelect int NULL,
    Plantilla_Correo_Id int NULL, BotonCorreo int NULL, BotonPreview int NULL, Solo_Lectura int NULL, Permitir_Borrado int NULL, Permitir_Edicion_En_Pantalla int NULL, Id_Ciclo_de_Firmas int NULL, Permiso_ABC int NULL,
    GenerarArchivo int NULL, Origen_Tipo_detalle int NULL, Origen_Id_detalle int NULL, Origen_detalle int NULL, Campo_relacion_detalle nvarchar(128) NULL, Campo_relacion_Encabezado nvarchar(128) NULL)
GO
IF OBJECT_ID('SubSet_Sist_Det') IS NULL
CREATE TABLE SubSet_Sist_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL,
    ID AS (NUM_DOC), Proceso nvarchar(255) NULL, Ruta_Proceso nvarchar(500) NULL, Parametros nvarchar(MAX) NULL, Ejecutar_Autimaticamente int NULL, Visible int NULL)
GO
-- Book Documentos: its header is edited through Datasets/CLS_BookDataset (ID receives the new
-- CVE_ENC, FHA_ALTA/USUARIO and FHA_CAMBIO/ULTIMOUSR are the audit columns it writes), its detail
-- rows through CLS_Book_Document (ir_doc_num_Doc is the document, CODIGO_LORVAVEX receives the new
-- idDet).
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'Documentos')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('Documentos', 'Documentos', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'Documentos_Enc', 'Documentos_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'Documentos')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'Documentos'
GO
IF OBJECT_ID('Documentos_Enc') IS NULL
CREATE TABLE Documentos_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL,
    ID bigint NULL, ID_BIBLIOTECA int NULL, ID_FUNCIONARIO int NULL, ID_REVISOR int NULL, ACTIVO int NULL, FECHA_CANCELACION datetime NULL, ID_GUID uniqueidentifier NULL, DESCRIPCION nvarchar(255) NULL)
GO
IF OBJECT_ID('Documentos_Det') IS NULL
CREATE TABLE Documentos_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL,
    ir_doc_num_Doc int NULL, CODIGO_LORVAVEX int NULL, ID_GUID uniqueidentifier NULL, DESCRIPCION nvarchar(255) NULL)
GO
-- issue 18: Facturak
-- Book eFact_GralConfig (Facturak/CLS_GeneralConfigDAL): the one row of the invoicing settings. Flags
-- the code compares with 1 are int, those it takes as they come are bit; it also opens the book
-- through Datasets/CLS_BookDataset, hence the ID, ID_BIBLIOTECA ... FECHA_CANCELACION columns.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eFact_GralConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, CreateDate, LastModification)
VALUES ('eFact_GralConfig', 'Configuracion general de Facturak', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eFact_GralConfig_Enc', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eFact_GralConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT)
SELECT ID_BLOQ, Name, HeaderTableName FROM CONF_BLOQ WHERE Name = 'eFact_GralConfig'
GO
IF OBJECT_ID('eFact_GralConfig_Enc') IS NULL
CREATE TABLE eFact_GralConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL,
    ID bigint NULL, ID_BIBLIOTECA int NULL, ID_FUNCIONARIO int NULL, ID_REVISOR int NULL, ACTIVO int NULL, FECHA_CANCELACION datetime NULL,
    CFDVersion int NULL, GenerarConFechaDeSistema int NULL, FechaContabilizacion int NULL, ModoAgenciasAuto int NULL, PSECFDI int NULL, CFDIEnProduccion int NULL,
    UserName nvarchar(100) NULL, Password nvarchar(100) NULL, ImportedDirectory nvarchar(500) NULL, ImportInputDirectory nvarchar(500) NULL, OldDaysAllowedForImport int NULL,
    AllowImportUnauthorized int NULL, ImportCFDIdentity int NULL, SendCFDIToMinetra int NULL, ImportProcessPrefacturas bit NULL, ValidateforWebService int NULL, NoDecimalesCFD int NULL,
    RegimenFiscal nvarchar(100) NULL, ValidateXMLforWebService int NULL, CxCContabilizaAutomatica int NULL, HideExchangeRateXML int NULL, IdIntegrador nvarchar(100) NULL,
    Konesh_token nvarchar(500) NULL, Konesh_cuenta nvarchar(100) NULL, Konesh_usuario nvarchar(100) NULL, Konesh_password nvarchar(100) NULL, IdVistaFacturasFijas int NULL, IdGuardataProject int NULL,
    IsAutomaticSending2Guardata int NULL, IsDigitalizadorFacturak int NULL, IsDigitalizadorValidaNET int NULL, ImportProcessSortBy int NULL, SavePDFInDB bit NULL, FieldsOperation nvarchar(MAX) NULL,
    IsPDFRequired int NULL, FormatOutputName nvarchar(255) NULL, IsAutoSendAcuse bit NULL, SeEnviaAlGenerar bit NULL, SeImprimeAlGenerar bit NULL, CierreDiarioActivo bit NULL, IdProjectHistorial int NULL,
    ConservaNombreOriginal bit NULL, SeEnviaCC bit NULL, ValInterna bit NULL, ValidarSoloEnSAT bit NULL, IdSINFProject int NULL, CuentaPagoDefault nvarchar(50) NULL, ValListas bit NULL, FeedBackProcess bit NULL,
    SerieNCAnticipo int NULL, AppendTaxAlways bit NULL, GenericPDF bit NULL, idCxCProcesoDeContabilizacion int NULL, SeriePAGDefault int NULL, TipoPagoClientes nvarchar(50) NULL, CorreosPago nvarchar(MAX) NULL,
    PSECFDIconsultas int NULL, CuentasPropinas nvarchar(MAX) NULL)
GO
-- Book tbSerie (Facturak/CLS_SerieDAL): the invoice series, each in the voucher book BookId; 200-299 are
-- the payment series.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'tbSerie')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, CreateDate, LastModification)
VALUES ('tbSerie', 'Series de Facturak', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'tbSerie_Enc', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'tbSerie')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT)
SELECT ID_BLOQ, Name, HeaderTableName FROM CONF_BLOQ WHERE Name = 'tbSerie'
GO
IF OBJECT_ID('tbSerie_Enc') IS NULL
CREATE TABLE tbSerie_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL,
    SerieId int NULL, BookId int NULL, IsActiva bit NULL)
GO
-- Book tbBook (CLS_SerieDAL.GetSeriesPAG): the name of each voucher book.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'tbBook')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, CreateDate, LastModification)
VALUES ('tbBook', 'Libros de comprobantes de Facturak', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'tbBook_Enc', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'tbBook')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT)
SELECT ID_BLOQ, Name, HeaderTableName FROM CONF_BLOQ WHERE Name = 'tbBook'
GO
IF OBJECT_ID('tbBook_Enc') IS NULL
CREATE TABLE tbBook_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL,
    BookId int NULL, BookName nvarchar(100) NULL)
GO
-- Book Comprobante: issued vouchers (Facturak/CLS_OperacionDAL). A voucher whose income is posted
-- (ContabilizadoIng = 1) and whose expense is not (ContabilizadoEgr = 0) waits to be posted.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'Comprobante')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, CreateDate, LastModification)
VALUES ('Comprobante', 'Comprobantes', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'Comprobante_Enc', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'Comprobante')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT)
SELECT ID_BLOQ, Name, HeaderTableName FROM CONF_BLOQ WHERE Name = 'Comprobante'
GO
IF OBJECT_ID('Comprobante_Enc') IS NULL
CREATE TABLE Comprobante_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL,
    ID bigint NULL, BookId int NULL, BookName nvarchar(100) NULL, Consecutivo int NULL, Serie nvarchar(25) NULL, Folio nvarchar(40) NULL, RFCEmisor nvarchar(13) NULL, RFCReceptor nvarchar(13) NULL,
    FechaEmision datetime NULL, Total decimal(18,2) NULL, ContabilizadoIng int NULL, AnioProceso int NULL, MesProceso int NULL, ContabilizadoEgr int NULL)
GO
