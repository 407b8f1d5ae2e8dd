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
-- Attachments, session variables, subsets and the document book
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
    Id int NULL, Clave nvarchar(50) NULL, Titulo nvarchar(255) NULL, Origen_Tipo int NULL, Origen_Id int NULL, Filtro_Id int NULL, Permitir_Altas int NULL, Permitir_Edicion int NULL, BotonExcel int NULL, MultiSelect int NULL,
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
IF OBJECT_ID('TR_Documentos_Enc_ID') IS NULL
EXEC ('CREATE TRIGGER TR_Documentos_Enc_ID ON Documentos_Enc AFTER INSERT AS UPDATE Documentos_Enc SET ID = CVE_ENC WHERE ID IS NULL')
GO
IF OBJECT_ID('Documentos_Det') IS NULL
CREATE TABLE Documentos_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL,
    ir_doc_num_Doc int NULL, CODIGO_LORVAVEX int NULL, ID_GUID uniqueidentifier NULL, DESCRIPCION nvarchar(255) NULL)
GO
-- CRM and Front books.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'CRM_Hotels')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('CRM_Hotels', 'Hoteles (CRM)', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'CRM_Hotels_Enc', 'CRM_Hotels_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'CRM_Hotels')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'CRM_Hotels'
GO
IF OBJECT_ID('CRM_Hotels_Enc') IS NULL
CREATE TABLE CRM_Hotels_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Code nvarchar(50) NULL, Name nvarchar(100) NULL, Description nvarchar(255) NULL, Server nvarchar(100) NULL, Port int NULL, TypTab nvarchar(1) NULL, EmailHotelAdmin nvarchar(255) NULL, DTELEMIN int NOT NULL DEFAULT (0))
GO
IF OBJECT_ID('CRM_Hotels_Det') IS NULL
CREATE TABLE CRM_Hotels_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iCRM_ClientSubset')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iCRM_ClientSubset', 'Subconjuntos de clientes (CRM)', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iCRM_ClientSubset_Enc', 'iCRM_ClientSubset_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iCRM_ClientSubset')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iCRM_ClientSubset'
GO
IF OBJECT_ID('iCRM_ClientSubset_Enc') IS NULL
CREATE TABLE iCRM_ClientSubset_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Campo1 nvarchar(100) NULL, Campo2 nvarchar(255) NULL, Campo3 nvarchar(MAX) NULL, eBookStatus int NOT NULL DEFAULT (0))
GO
IF OBJECT_ID('iCRM_ClientSubset_Det') IS NULL
CREATE TABLE iCRM_ClientSubset_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'CRM_GeneralConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('CRM_GeneralConfig', 'Configuracion general (CRM)', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'CRM_GeneralConfig_Enc', 'CRM_GeneralConfig_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'CRM_GeneralConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'CRM_GeneralConfig'
GO
IF OBJECT_ID('CRM_GeneralConfig_Enc') IS NULL
CREATE TABLE CRM_GeneralConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, icCliente numeric(9) NULL, CFG_sigClaveClienteXXX nvarchar(50) NULL, CFG_PermiteReplicarXXX int NULL)
GO
IF OBJECT_ID('CRM_GeneralConfig_Det') IS NULL
CREATE TABLE CRM_GeneralConfig_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iCRM_AdditionalInfo')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iCRM_AdditionalInfo', 'Paginas adicionales de clientes (CRM)', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iCRM_AdditionalInfo_Enc', 'iCRM_AdditionalInfo_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iCRM_AdditionalInfo')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iCRM_AdditionalInfo'
GO
IF OBJECT_ID('iCRM_AdditionalInfo_Enc') IS NULL
CREATE TABLE iCRM_AdditionalInfo_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, BookId numeric(9) NULL, PageName nvarchar(100) NULL, PageDescription nvarchar(255) NULL, RelationFieldName nvarchar(100) NULL, RelationType int NULL, ViewId numeric(9) NULL)
GO
IF OBJECT_ID('iCRM_AdditionalInfo_Det') IS NULL
CREATE TABLE iCRM_AdditionalInfo_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'CRM_RelHotel')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('CRM_RelHotel', 'Relacion hotel-empresa (CRM)', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'CRM_RelHotel_Enc', 'CRM_RelHotel_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'CRM_RelHotel')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'CRM_RelHotel'
GO
IF OBJECT_ID('CRM_RelHotel_Enc') IS NULL
CREATE TABLE CRM_RelHotel_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, icCliente numeric(9) NULL, IdEmpresa numeric(9) NULL, IdHotel numeric(9) NULL, ClaveHotel nvarchar(50) NULL, Item_Local nvarchar(50) NULL, Created datetime DEFAULT (getdate()))
GO
IF OBJECT_ID('CRM_RelHotel_Det') IS NULL
CREATE TABLE CRM_RelHotel_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iFrontGeneralConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iFrontGeneralConfig', 'Configuracion general (Front)', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iFrontGeneralConfig_Enc', 'iFrontGeneralConfig_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iFrontGeneralConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iFrontGeneralConfig'
GO
IF OBJECT_ID('iFrontGeneralConfig_Enc') IS NULL
CREATE TABLE iFrontGeneralConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL)
GO
IF OBJECT_ID('iFrontGeneralConfig_Det') IS NULL
CREATE TABLE iFrontGeneralConfig_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iADM_ClientType')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iADM_ClientType', 'Tipos de cliente', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iADM_ClientType_Enc', 'iADM_ClientType_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iADM_ClientType')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iADM_ClientType'
GO
IF OBJECT_ID('iADM_ClientType_Enc') IS NULL
CREATE TABLE iADM_ClientType_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, idClientType numeric(9) NULL)
GO
IF OBJECT_ID('iADM_ClientType_Det') IS NULL
CREATE TABLE iADM_ClientType_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eGRD_BUS')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eGRD_BUS', 'Unidades de negocio', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eGRD_BUS_Enc', 'eGRD_BUS_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eGRD_BUS')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eGRD_BUS'
GO
IF OBJECT_ID('eGRD_BUS_Enc') IS NULL
CREATE TABLE eGRD_BUS_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, RncPAT nvarchar(20) NULL)
GO
IF OBJECT_ID('eGRD_BUS_Det') IS NULL
CREATE TABLE eGRD_BUS_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iADM_Client')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iADM_Client', 'Clientes', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iADM_Client_Enc', 'iADM_Client_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iADM_Client')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iADM_Client'
GO
IF OBJECT_ID('iADM_Client_Enc') IS NULL
CREATE TABLE iADM_Client_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, RNC_REC nvarchar(20) NULL, Campo6 nvarchar(100) NULL)
GO
IF OBJECT_ID('iADM_Client_Det') IS NULL
CREATE TABLE iADM_Client_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- Default books and the activity states the CRM reports read.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eActivity')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eActivity', 'Actividades', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eActivity_Enc', 'eActivity_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eActivity')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eActivity'
GO
IF OBJECT_ID('eActivity_Enc') IS NULL
CREATE TABLE eActivity_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, IDACTIVITY numeric(9) NULL, Nombre nvarchar(100) NULL, PRIMER_NOMBRE nvarchar(50) NULL, SEGUNDO_NOMBRE nvarchar(50) NULL, PRIMER_APELLIDO nvarchar(50) NULL, SEGUNDO_APELLIDO nvarchar(50) NULL, EJECUTIVO nvarchar(100) NULL, FECHA_ACTIVIDAD_FIN datetime NULL)
GO
IF OBJECT_ID('eActivity_Det') IS NULL
CREATE TABLE eActivity_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eStatus')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eStatus', 'Estatus', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eStatus_Enc', 'eStatus_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eStatus')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eStatus'
GO
IF OBJECT_ID('eStatus_Enc') IS NULL
CREATE TABLE eStatus_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, IDSTATUS numeric(9) NULL, IDESTADO numeric(9) NULL, ES_05 nvarchar(100) NULL)
GO
IF OBJECT_ID('eStatus_Det') IS NULL
CREATE TABLE eStatus_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eCompany')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eCompany', 'Empresas', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eCompany_Enc', 'eCompany_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eCompany')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eCompany'
GO
IF OBJECT_ID('eCompany_Enc') IS NULL
CREATE TABLE eCompany_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, IDORGCOMPANY numeric(9) NULL, NOMBREORGCOMPANY nvarchar(150) NULL, IDSTATUS numeric(9) NULL)
GO
IF OBJECT_ID('eCompany_Det') IS NULL
CREATE TABLE eCompany_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eCompanyContact')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eCompanyContact', 'Contactos de empresas', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eCompanyContact_Enc', 'eCompanyContact_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eCompanyContact')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eCompanyContact'
GO
IF OBJECT_ID('eCompanyContact_Enc') IS NULL
CREATE TABLE eCompanyContact_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, IDCOMPANYCONTACT numeric(9) NULL, IDORGCOMPANY numeric(9) NULL, IDPERSONACONTACTO numeric(9) NULL, IDCONTACT numeric(9) NULL, IDSTATUS numeric(9) NULL, NOMBRECARGO nvarchar(100) NULL)
GO
IF OBJECT_ID('eCompanyContact_Det') IS NULL
CREATE TABLE eCompanyContact_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'ePerson')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ePerson', 'Personas', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'ePerson_Enc', 'ePerson_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'ePerson')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ePerson'
GO
IF OBJECT_ID('ePerson_Enc') IS NULL
CREATE TABLE ePerson_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, IDPERSONA numeric(9) NULL, Nombre nvarchar(100) NULL, TELEFONOPERSONA nvarchar(50) NULL, MAILPERSONA nvarchar(150) NULL)
GO
IF OBJECT_ID('ePerson_Det') IS NULL
CREATE TABLE ePerson_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eContact')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eContact', 'Contactos', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eContact_Enc', 'eContact_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eContact')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eContact'
GO
IF OBJECT_ID('eContact_Enc') IS NULL
CREATE TABLE eContact_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, IDCONTACT numeric(9) NULL, IDSTATUS numeric(9) NULL, CODIGOCONTACTO nvarchar(50) NULL)
GO
IF OBJECT_ID('eContact_Det') IS NULL
CREATE TABLE eContact_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF OBJECT_ID('MINETRA_ACTIVITIES_X_STATES') IS NULL
CREATE TABLE MINETRA_ACTIVITIES_X_STATES (IDACTIVITY numeric(9) NULL, IDORGCOMPANY numeric(9) NULL, IDSTATUS numeric(9) NULL)
GO
-- Internal books registered in the catalogue with CLS_MAESTRA's layout; Id (the
-- name the classes read) is computed from NUM_DOC, the document number the book engine writes.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eAccountingSystem')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eAccountingSystem', 'Sistemas contables', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'eAccountingSystem_Enc', 'eAccountingSystem_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eAccountingSystem')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eAccountingSystem'
GO
IF OBJECT_ID('eAccountingSystem_Enc') IS NULL
CREATE TABLE eAccountingSystem_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), Clave nvarchar(50) NULL, NombreEnSistema nvarchar(200) NULL, Descripcion nvarchar(500) NULL, IdBookPolizas numeric(9) NULL, IdBookSaldos numeric(9) NULL, IdBookPresupuestos numeric(9) NULL, IdCapturaContable numeric(9) NULL, IdCatalogoCuentas numeric(9) NULL, IdCatalogoDeptos numeric(9) NULL, IdBalanzaComprobacion numeric(9) NULL, IdPolizasPorFecha numeric(9) NULL, IdPolizasXFechaResumen numeric(9) NULL, IdAuxiliarMensual numeric(9) NULL, IdAuxiliarAnual numeric(9) NULL, IdRelacionCtaDepto numeric(9) NULL, IdBalanzaComprobacionAnual numeric(9) NULL, IdAuxiliarMensualDepto numeric(9) NULL, IdNivelAuxiliarMensualDeptoContable numeric(9) NULL, IdAuxiliarAnualDepto numeric(9) NULL, IdNivelAuxiliarAnualDeptoContable numeric(9) NULL, IdPolizasXFechaResumenDepto numeric(9) NULL, IdEstadoResultados numeric(9) NULL, IdEstadoResultadosxDepto numeric(9) NULL, IdBalanceGeneral numeric(9) NULL, EsEmpresaConsolidadora nvarchar(10) NULL, lBloquearEditarPolizas nvarchar(10) NULL)
GO
IF OBJECT_ID('eAccountingSystem_Det') IS NULL
CREATE TABLE eAccountingSystem_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'ActiveUsers')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ActiveUsers', 'Usuarios activos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'ActiveUsers_Enc', 'ActiveUsers_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'ActiveUsers')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ActiveUsers'
GO
IF OBJECT_ID('ActiveUsers_Enc') IS NULL
CREATE TABLE ActiveUsers_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID AS (NUM_DOC), NOMBRE_USUARIO nvarchar(100) NULL, FECHA_INICIO datetime NULL, SECCION nvarchar(100) NULL, ID_CAPTURA float NULL)
GO
IF OBJECT_ID('ActiveUsers_Det') IS NULL
CREATE TABLE ActiveUsers_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eAviso')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eAviso', 'Avisos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'eAviso_Enc', 'eAviso_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eAviso')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eAviso'
GO
IF OBJECT_ID('eAviso_Enc') IS NULL
CREATE TABLE eAviso_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), Activo bit NULL, IdProceso numeric(9) NULL, Instrucciones nvarchar(MAX) NULL, Titulo nvarchar(200) NULL, Valor nvarchar(MAX) NULL)
GO
IF OBJECT_ID('eAviso_Det') IS NULL
CREATE TABLE eAviso_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'f_inf_label_list')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('f_inf_label_list', 'Años', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'f_inf_label_list_Enc', 'f_inf_label_list_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'f_inf_label_list')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'f_inf_label_list'
GO
IF OBJECT_ID('f_inf_label_list_Enc') IS NULL
CREATE TABLE f_inf_label_list_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, anio int NULL)
GO
IF OBJECT_ID('f_inf_label_list_Det') IS NULL
CREATE TABLE f_inf_label_list_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'INF_AyudasTablerosCrystal')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('INF_AyudasTablerosCrystal', 'Ayudas de los tableros', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'INF_AyudasTablerosCrystal_Enc', 'INF_AyudasTablerosCrystal_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'INF_AyudasTablerosCrystal')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'INF_AyudasTablerosCrystal'
GO
IF OBJECT_ID('INF_AyudasTablerosCrystal_Enc') IS NULL
CREATE TABLE INF_AyudasTablerosCrystal_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), consulta nvarchar(MAX) NULL, title nvarchar(200) NULL, tamanhox int NULL, tamanhoy int NULL, idfiltro int NULL)
GO
IF OBJECT_ID('INF_AyudasTablerosCrystal_Det') IS NULL
CREATE TABLE INF_AyudasTablerosCrystal_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'TreeStructCfg_Sist')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('TreeStructCfg_Sist', 'Configuraciones de vista de arbol', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'TreeStructCfg_Sist_Enc', 'TreeStructCfg_Sist_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'TreeStructCfg_Sist')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'TreeStructCfg_Sist'
GO
IF OBJECT_ID('TreeStructCfg_Sist_Enc') IS NULL
CREATE TABLE TreeStructCfg_Sist_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, id AS (NUM_DOC), bookid numeric(9) NULL, codigo nvarchar(50) NULL, Titulo nvarchar(200) NULL, Activo int NULL, AllowEdit int NULL, AllowExportExcel int NULL, AllowMoveTree int NULL, AllowPrintPreview int NULL, AllowDelete int NULL, FieldParentName nvarchar(128) NULL, BookCategoryId numeric(9) NULL, IsAccountingCatalog int NULL, AccountCaracterNumber int NULL)
GO
IF OBJECT_ID('TreeStructCfg_Sist_Det') IS NULL
CREATE TABLE TreeStructCfg_Sist_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'TreeStructFields_Sist')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('TreeStructFields_Sist', 'Campos de las vistas de arbol', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'TreeStructFields_Sist_Enc', 'TreeStructFields_Sist_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'TreeStructFields_Sist')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'TreeStructFields_Sist'
GO
IF OBJECT_ID('TreeStructFields_Sist_Enc') IS NULL
CREATE TABLE TreeStructFields_Sist_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), TreeCfgId numeric(9) NULL, FieldName nvarchar(128) NULL, FieldDescription nvarchar(200) NULL, [Order] int NULL)
GO
IF OBJECT_ID('TreeStructFields_Sist_Det') IS NULL
CREATE TABLE TreeStructFields_Sist_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iCatalogoConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iCatalogoConfig', 'Configuraciones de catalogos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iCatalogoConfig_Enc', 'iCatalogoConfig_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iCatalogoConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iCatalogoConfig'
GO
IF OBJECT_ID('iCatalogoConfig_Enc') IS NULL
CREATE TABLE iCatalogoConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), Code nvarchar(50) NULL, Name nvarchar(200) NULL, Description nvarchar(500) NULL, IdCatalog numeric(9) NULL, IdTreeConfig numeric(9) NULL)
GO
IF OBJECT_ID('iCatalogoConfig_Det') IS NULL
CREATE TABLE iCatalogoConfig_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iCicloDeFirmas')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iCicloDeFirmas', 'Ciclos de firmas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iCicloDeFirmas_Enc', 'iCicloDeFirmas_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iCicloDeFirmas')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iCicloDeFirmas'
GO
IF OBJECT_ID('iCicloDeFirmas_Enc') IS NULL
CREATE TABLE iCicloDeFirmas_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), Clave nvarchar(50) NULL, BookId numeric(9) NULL, [Descripción] nvarchar(500) NULL, Nombre nvarchar(200) NULL, TipodeCiclo int NULL, PermitirCancelar bit NULL, PermitirDescartar bit NULL, ProcesoTerminalCiclo numeric(9) NULL, UseSchedule bit NULL, ScheduleId numeric(9) NULL, Activarfirmalote bit NULL, Autofinalizaproceso bit NULL, Reportelotes numeric(9) NULL, activadevolucion bit NULL, ReporteDevolucion numeric(9) NULL, Camposvalidacionsustitucion nvarchar(MAX) NULL)
GO
IF OBJECT_ID('iCicloDeFirmas_Det') IS NULL
CREATE TABLE iCicloDeFirmas_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iProceso')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iProceso', 'Procesos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iProceso_Enc', 'iProceso_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iProceso')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iProceso'
GO
IF OBJECT_ID('iProceso_Enc') IS NULL
CREATE TABLE iProceso_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), Clave nvarchar(50) NULL, [Descripción] nvarchar(500) NULL)
GO
IF OBJECT_ID('iProceso_Det') IS NULL
CREATE TABLE iProceso_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iDirectoryConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iDirectoryConfig', 'Configuraciones de directorios de contactos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iDirectoryConfig_Enc', 'iDirectoryConfig_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iDirectoryConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iDirectoryConfig'
GO
IF OBJECT_ID('iDirectoryConfig_Enc') IS NULL
CREATE TABLE iDirectoryConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), BookId numeric(9) NULL, Code nvarchar(50) NULL, Name nvarchar(200) NULL, Description nvarchar(500) NULL, IsPublic bit NULL)
GO
IF OBJECT_ID('iDirectoryConfig_Det') IS NULL
CREATE TABLE iDirectoryConfig_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iDBConnection')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iDBConnection', 'Conexiones a bases de datos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iDBConnection_Enc', 'iDBConnection_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iDBConnection')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iDBConnection'
GO
IF OBJECT_ID('iDBConnection_Enc') IS NULL
CREATE TABLE iDBConnection_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), DatabaseType int NULL, Server nvarchar(128) NULL, [Database] nvarchar(128) NULL, UserName nvarchar(128) NULL, Password nvarchar(128) NULL, ProgramName nvarchar(128) NULL, ProgramSectionName nvarchar(128) NULL)
GO
IF OBJECT_ID('iDBConnection_Det') IS NULL
CREATE TABLE iDBConnection_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iFirmaDelDocumento')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iFirmaDelDocumento', 'Firmas de los documentos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iFirmaDelDocumento_Enc', 'iFirmaDelDocumento_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iFirmaDelDocumento')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iFirmaDelDocumento'
GO
IF OBJECT_ID('iFirmaDelDocumento_Enc') IS NULL
CREATE TABLE iFirmaDelDocumento_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), FechaFirmado datetime NULL, GrupoFirmante numeric(9) NULL, Iniciales nvarchar(20) NULL, DocId numeric(9) NULL, Ciclo numeric(9) NULL, FirmaEncriptada nvarchar(MAX) NULL, Cancelada bit NULL, FechaCancelacion datetime NULL, GrupoOrden numeric(9) NULL, DocumentoBookId numeric(9) NULL, Devuelto bit NULL, FechaDevolucion datetime NULL)
GO
IF OBJECT_ID('iFirmaDelDocumento_Det') IS NULL
CREATE TABLE iFirmaDelDocumento_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iFirmasPorLote')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iFirmasPorLote', 'Firmas por lote', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iFirmasPorLote_Enc', 'iFirmasPorLote_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iFirmasPorLote')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iFirmasPorLote'
GO
IF OBJECT_ID('iFirmasPorLote_Enc') IS NULL
CREATE TABLE iFirmasPorLote_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), ClaveLote nvarchar(50) NULL, DescripcionLote nvarchar(500) NULL, FechaFirmado datetime NULL, Folio numeric(9) NULL, CicloFirmaId numeric(9) NULL, Paso numeric(9) NULL, Estado int NULL DEFAULT (1))
GO
IF OBJECT_ID('iFirmasPorLote_Det') IS NULL
CREATE TABLE iFirmasPorLote_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), IdLote numeric(9) NULL, IdDocumento numeric(9) NULL, Devuelto bit NULL, CicloId numeric(9) NULL, Paso numeric(9) NULL, Folio numeric(9) NULL, Estado int NULL DEFAULT (1), FechaDevuelto datetime NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iQuestions')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iQuestions', 'Preguntas del foro', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iQuestions_Enc', 'iQuestions_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iQuestions')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iQuestions'
GO
IF OBJECT_ID('iQuestions_Enc') IS NULL
CREATE TABLE iQuestions_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Grupo nvarchar(100) NULL)
GO
IF OBJECT_ID('iQuestions_Det') IS NULL
CREATE TABLE iQuestions_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iForumTopic')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iForumTopic', 'Temas del foro', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iForumTopic_Enc', 'iForumTopic_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iForumTopic')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iForumTopic'
GO
IF OBJECT_ID('iForumTopic_Enc') IS NULL
CREATE TABLE iForumTopic_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, status int NULL, [group] nvarchar(100) NULL)
GO
IF OBJECT_ID('iForumTopic_Det') IS NULL
CREATE TABLE iForumTopic_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iIntegradorConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iIntegradorConfig', 'Configuraciones de integradores', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iIntegradorConfig_Enc', 'iIntegradorConfig_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iIntegradorConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iIntegradorConfig'
GO
IF OBJECT_ID('iIntegradorConfig_Enc') IS NULL
CREATE TABLE iIntegradorConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, id AS (NUM_DOC), clave nvarchar(50) NULL, nombre nvarchar(200) NULL, descripcion nvarchar(500) NULL, Usaragenda int NULL, BookId numeric(9) NULL, ViewId numeric(9) NULL, ScheduleId numeric(9) NULL, ShowEmailButton bit NULL, SysAdd bit NULL, NoAdd bit NULL, SysEdit bit NULL, NoEdit bit NULL, SysDelete bit NULL, NoDelete bit NULL, SysTracing bit NULL, NoTracing bit NULL, SysTools bit NULL, NoTools bit NULL, AutoSummaryTypeNum bit NULL)
GO
IF OBJECT_ID('iIntegradorConfig_Det') IS NULL
CREATE TABLE iIntegradorConfig_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iIntegradorPestanas')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iIntegradorPestanas', 'Pestañas de los integradores', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iIntegradorPestanas_Enc', 'iIntegradorPestanas_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iIntegradorPestanas')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iIntegradorPestanas'
GO
IF OBJECT_ID('iIntegradorPestanas_Enc') IS NULL
CREATE TABLE iIntegradorPestanas_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, IDINTEGRADORCAMPOS AS (NUM_DOC), IDLIBRO numeric(9) NULL, NOMBREPAGINA nvarchar(200) NULL, DESCRIPCIONPAGINA nvarchar(500) NULL, CAMPORELACIONADO nvarchar(128) NULL, TIPORELACION int NULL, IDCONFIGURACION numeric(9) NULL, IDTABLAVISTA numeric(9) NULL, ORDEN int NULL, CAMPOPADRERELACIONAL nvarchar(128) NULL)
GO
IF OBJECT_ID('iIntegradorPestanas_Det') IS NULL
CREATE TABLE iIntegradorPestanas_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iMatriculaConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iMatriculaConfig', 'Series de folios', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iMatriculaConfig', 'iMatriculaConfig_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iMatriculaConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iMatriculaConfig'
GO
IF OBJECT_ID('iMatriculaConfig') IS NULL
CREATE TABLE iMatriculaConfig (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, id AS (NUM_DOC), serie nvarchar(400) NULL, descripcion nvarchar(500) NULL, nextfol int NULL)
GO
IF OBJECT_ID('iMatriculaConfig_Det') IS NULL
CREATE TABLE iMatriculaConfig_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- Template controls (CLS_ComplementaryTemplateControls) write their own rows; MAESTRA names their tables:
-- LoggedOn the controls, Creator their relations (the book's detail table).
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'CompControls_Sist')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('CompControls_Sist', 'Controles complementarios de las plantillas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'CompControls_Sist_Enc', 'CompControls_Sist_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'CompControls_Sist')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'CompControls_Sist'
GO
IF OBJECT_ID('CompControls_Sist_Enc') IS NULL
CREATE TABLE CompControls_Sist_Enc (Id int IDENTITY(1,1) NOT NULL PRIMARY KEY, CreatedOn datetime NULL, LoggedOn nvarchar(50) NULL, Nombre nvarchar(128) NULL, Titulo nvarchar(200) NULL, TipoControl int NULL, CoordX int NULL, CoordY int NULL, InternalBookId int NULL, PageIndex int NULL, Altura int NULL, Ancho int NULL, SourceType int NULL, SourceId int NULL, TabIndex int NULL, ShortOutputText nvarchar(200) NULL, SecondaryShortOutputText nvarchar(200) NULL, ThirdShortOutputText nvarchar(200) NULL)
GO
IF OBJECT_ID('CompControls_Sist_Det') IS NULL
CREATE TABLE CompControls_Sist_Det (Id int IDENTITY(1,1) NOT NULL PRIMARY KEY, CompControlId int NULL, CreatedOn datetime NULL, LoggedOn nvarchar(50) NULL, BookSourceField nvarchar(128) NULL, TargetPrompt nvarchar(200) NULL)
GO
IF OBJECT_ID('MAESTRA') IS NULL
CREATE TABLE MAESTRA (Nombre nvarchar(100) NOT NULL, LoggedOn nvarchar(128) NULL, Creator nvarchar(128) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM MAESTRA WHERE Nombre = 'CompControls_Sist')
INSERT INTO MAESTRA (Nombre, LoggedOn, Creator) VALUES ('CompControls_Sist', 'CompControls_Sist_Enc', 'CompControls_Sist_Det')
GO
-- Trigger scripts kept as rows (CLS_FirmaDelDocumentoDAL) and the folio trace (CLS_MatriculaDal.GetOrCreateFolioScript).
IF OBJECT_ID('iTriggers_Config') IS NULL
CREATE TABLE iTriggers_Config (TriggerTable nvarchar(128) NULL)
GO
IF OBJECT_ID('iTriggers') IS NULL
CREATE TABLE iTriggers (autoid int IDENTITY(1,1) NOT NULL PRIMARY KEY, ObjectTable nvarchar(128) NULL, TriggerName nvarchar(128) NULL, Settings nvarchar(MAX) NULL)
GO
IF OBJECT_ID('trazabilidad') IS NULL
CREATE TABLE trazabilidad (maestra nvarchar(100) NULL, Reg int NULL, Usua nvarchar(50) NULL, Fecha datetime NULL, Hora nvarchar(20) NULL, Accion nvarchar(50) NULL, Serie nvarchar(400) NULL, Anexo1 int NULL)
GO
-- Facturak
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
IF OBJECT_ID('TR_eFact_GralConfig_Enc_ID') IS NULL
EXEC ('CREATE TRIGGER TR_eFact_GralConfig_Enc_ID ON eFact_GralConfig_Enc AFTER INSERT AS UPDATE eFact_GralConfig_Enc SET ID = CVE_ENC WHERE ID IS NULL')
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
-- Reports (BW_REPORTES, CONF_REPORTES), their questions and attachments, workspace sessions.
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
-- Templates, their fields, help tables, views, notes, variables and level configuration.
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
-- Internal books written through the book engine (catalogue rows, header
-- tables with CLS_MAESTRA's fixed fields); a book whose classes read or write an id column gets it
-- numbered from NUM_DOC when the row is inserted.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iPasosFlujoDeTrabajo')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iPasosFlujoDeTrabajo', 'Pasos de los flujos de trabajo de firmas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'flujodepasos', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iPasosFlujoDeTrabajo')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iPasosFlujoDeTrabajo'
GO
IF OBJECT_ID('flujodepasos') IS NULL
CREATE TABLE flujodepasos (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, IdCiclo numeric(9) NULL, ClavePaso nvarchar(50) NULL, Nombre nvarchar(255) NULL, Descripcion nvarchar(MAX) NULL, OrdenDelPaso numeric(9) NULL, PermiteImportarDocto bit NULL, DigitalizaParaFirmar bit NULL, ReglasPaso nvarchar(MAX) NULL)
GO
IF OBJECT_ID('TR_flujodepasos_Id') IS NULL
EXEC ('CREATE TRIGGER TR_flujodepasos_Id ON flujodepasos AFTER INSERT AS UPDATE flujodepasos SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iGruposFirmantes')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iGruposFirmantes', 'Grupos firmantes de los pasos de un ciclo', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'GruposFirmantes', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iGruposFirmantes')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iGruposFirmantes'
GO
IF OBJECT_ID('GruposFirmantes') IS NULL
CREATE TABLE GruposFirmantes (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, CicloId numeric(9) NULL, PasoFlujoTrabajo nvarchar(50) NULL, Firmante bit NULL)
GO
IF OBJECT_ID('TR_GruposFirmantes_Id') IS NULL
EXEC ('CREATE TRIGGER TR_GruposFirmantes_Id ON GruposFirmantes AFTER INSERT AS UPDATE GruposFirmantes SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iGrupos')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iGrupos', 'Grupos de usuarios de un ciclo', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'grupos', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iGrupos')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iGrupos'
GO
IF OBJECT_ID('grupos') IS NULL
CREATE TABLE grupos (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, CicloId numeric(9) NULL, ClavePaso nvarchar(50) NULL, Nombre nvarchar(255) NULL)
GO
IF OBJECT_ID('TR_grupos_Id') IS NULL
EXEC ('CREATE TRIGGER TR_grupos_Id ON grupos AFTER INSERT AS UPDATE grupos SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iGruposUsuarios')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iGruposUsuarios', 'Usuarios de cada grupo', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'GruposUsuarios', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iGruposUsuarios')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iGruposUsuarios'
GO
IF OBJECT_ID('GruposUsuarios') IS NULL
CREATE TABLE GruposUsuarios (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, IdGrupo numeric(9) NULL, IdUsuario numeric(9) NULL)
GO
IF OBJECT_ID('TR_GruposUsuarios_Id') IS NULL
EXEC ('CREATE TRIGGER TR_GruposUsuarios_Id ON GruposUsuarios AFTER INSERT AS UPDATE GruposUsuarios SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'dbCONF_CAPTURAS')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('dbCONF_CAPTURAS', 'Configuraciones de capturas (polizas)', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'dbCONF_CAPTURAS_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'dbCONF_CAPTURAS')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'dbCONF_CAPTURAS'
GO
IF OBJECT_ID('dbCONF_CAPTURAS_Enc') IS NULL
CREATE TABLE dbCONF_CAPTURAS_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, idManual numeric(9) NULL, Folio_Actual numeric(18) NULL, IdLibro numeric(9) NULL, Codigo nvarchar(50) NULL, Nombre nvarchar(255) NULL, Estatus nvarchar(20) NULL, IdPlantilla numeric(9) NULL, IdSistemaContable numeric(9) NULL)
GO
IF OBJECT_ID('TR_dbCONF_CAPTURAS_Enc_idManual') IS NULL
EXEC ('CREATE TRIGGER TR_dbCONF_CAPTURAS_Enc_idManual ON dbCONF_CAPTURAS_Enc AFTER INSERT AS UPDATE dbCONF_CAPTURAS_Enc SET idManual = NUM_DOC WHERE idManual IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'dbCONF_CAPTURAScampos')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('dbCONF_CAPTURAScampos', 'Campos de las configuraciones de capturas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'dbCONF_CAPTURAScampos_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'dbCONF_CAPTURAScampos')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'dbCONF_CAPTURAScampos'
GO
IF OBJECT_ID('dbCONF_CAPTURAScampos_Enc') IS NULL
CREATE TABLE dbCONF_CAPTURAScampos_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, cfg_idconfig numeric(9) NULL, cfg_fieldname nvarchar(128) NULL, cfg_fieldtype nvarchar(50) NULL, cfg_sectiontype nvarchar(50) NULL, cfg_charge nvarchar(5) NULL, cfg_credit nvarchar(5) NULL, cfg_groupfield nvarchar(5) NULL, cfg_isidcaptura nvarchar(5) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'ProceduresDb')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ProceduresDb', 'Procedimientos almacenados', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'ProceduresDb_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'ProceduresDb')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ProceduresDb'
GO
IF OBJECT_ID('ProceduresDb_Enc') IS NULL
CREATE TABLE ProceduresDb_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Code nvarchar(50) NULL, Name nvarchar(128) NULL, Description nvarchar(255) NULL, StoredProcedure nvarchar(MAX) NULL)
GO
IF OBJECT_ID('TR_ProceduresDb_Enc_Id') IS NULL
EXEC ('CREATE TRIGGER TR_ProceduresDb_Enc_Id ON ProceduresDb_Enc AFTER INSERT AS UPDATE ProceduresDb_Enc SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'ProductoSatelite')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ProductoSatelite', 'Productos satelite y submodulos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'ProductoSatelite', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'ProductoSatelite')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ProductoSatelite'
GO
IF OBJECT_ID('ProductoSatelite') IS NULL
CREATE TABLE ProductoSatelite (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID numeric(9) NULL, LShortName nvarchar(100) NULL, Version nvarchar(50) NULL, Description nvarchar(255) NULL, URL nvarchar(255) NULL, EXEFile nvarchar(255) NULL, Icono nvarchar(255) NULL)
GO
IF OBJECT_ID('TR_ProductoSatelite_ID') IS NULL
EXEC ('CREATE TRIGGER TR_ProductoSatelite_ID ON ProductoSatelite AFTER INSERT AS UPDATE ProductoSatelite SET ID = NUM_DOC WHERE ID IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'ProgramParameters')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ProgramParameters', 'Parametros de los procedimientos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'ProgramParameters_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'ProgramParameters')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ProgramParameters'
GO
IF OBJECT_ID('ProgramParameters_Enc') IS NULL
CREATE TABLE ProgramParameters_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID numeric(9) NULL, COMPARATOR nvarchar(50) NULL, DESCRIPTION nvarchar(255) NULL, NAME nvarchar(128) NULL, DEFAULTVALUE nvarchar(255) NULL, ENVIRONMENTVARIABLE numeric(9) NULL, FIELDTYPE nvarchar(50) NULL, IDHELP numeric(9) NULL, PROCEDUREID numeric(9) NULL, MANDATORY numeric(9) NULL, READ_ONLY nvarchar(5) NULL, TYPE nvarchar(50) NULL)
GO
IF OBJECT_ID('TR_ProgramParameters_Enc_ID') IS NULL
EXEC ('CREATE TRIGGER TR_ProgramParameters_Enc_ID ON ProgramParameters_Enc AFTER INSERT AS UPDATE ProgramParameters_Enc SET ID = NUM_DOC WHERE ID IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'Agenda_Sistema')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('Agenda_Sistema', 'Agenda del sistema', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'Agenda_Sistema_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'Agenda_Sistema')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'Agenda_Sistema'
GO
IF OBJECT_ID('Agenda_Sistema_Enc') IS NULL
CREATE TABLE Agenda_Sistema_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID numeric(9) NULL, F_Creacion datetime NULL, ACTIVIDAD_TIPO nvarchar(100) NULL, SUBACTIVIDAD_TIPO nvarchar(100) NULL, USUARIO_ASIGNADO nvarchar(50) NULL, SUPERVISOR nvarchar(50) NULL, SUPERVISOR2 nvarchar(50) NULL, ASIGNADO_POR nvarchar(50) NULL, COMENTARIO nvarchar(MAX) NULL, F_Cancelacion datetime NULL, FECHA_FIN datetime NULL, FECHA_ESTIMADA datetime NULL, F_Modificacion datetime NULL, F_PROGRAMADA datetime NULL, F_Reprogramacion datetime NULL, FECHA_INICIO datetime NULL, HORA_INICIO nvarchar(10) NULL, MINUTO_INICIO nvarchar(10) NULL, AYUDA1 nvarchar(255) NULL, AYUDA1_ID numeric(9) NULL, AYUDA2 nvarchar(255) NULL, AYUDA2_ID numeric(9) NULL, AYUDA3 nvarchar(255) NULL, AYUDA3_ID numeric(9) NULL, ALTA_PRIORIDAD nvarchar(50) NULL, ESTADO numeric(9) NULL, NU_AGENDA nvarchar(100) NULL, ENTERADO numeric(9) NULL, RESULTADO nvarchar(MAX) NULL, META nvarchar(MAX) NULL, TODO_EL_DIA numeric(9) NULL, LUGAR nvarchar(255) NULL, PORCENTAJE_COMPLETADO numeric(9) NULL, RECORDATORIO nvarchar(255) NULL, TIPO numeric(9) NULL, TEXTO1 nvarchar(255) NULL, NUMERICO1 numeric(18,4) NULL, NUMERICO2 numeric(18,4) NULL, NUMERICO3 numeric(18,4) NULL, NUMERICO4 numeric(18,4) NULL, NUMERICO5 numeric(18,4) NULL, NUMERICO6 numeric(18,4) NULL, Referencia_ID numeric(9) NULL)
GO
IF OBJECT_ID('TR_Agenda_Sistema_Enc_ID') IS NULL
EXEC ('CREATE TRIGGER TR_Agenda_Sistema_Enc_ID ON Agenda_Sistema_Enc AFTER INSERT AS UPDATE Agenda_Sistema_Enc SET ID = NUM_DOC WHERE ID IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iScheduleConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iScheduleConfig', 'Configuraciones de agendas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iScheduleConfig_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iScheduleConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iScheduleConfig'
GO
IF OBJECT_ID('iScheduleConfig_Enc') IS NULL
CREATE TABLE iScheduleConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, BookId numeric(9) NULL, Code nvarchar(50) NULL, Description nvarchar(255) NULL, Help1Id numeric(9) NULL, Help2Id numeric(9) NULL, Help3Id numeric(9) NULL, Name nvarchar(255) NULL, IsPublic numeric(9) NULL, ViewName nvarchar(128) NULL, SeguimientoAlTerminar bit NULL, Notificar bit NULL, CampoFiltroHelp2 nvarchar(128) NULL, ValorFiltroHelp2 nvarchar(255) NULL, FiltroCadenaHelp2 nvarchar(255) NULL, ReportId1 numeric(9) NULL, ReportId2 numeric(9) NULL, ReportId3 numeric(9) NULL, MailTemplateId1 numeric(9) NULL, MailTemplateId2 numeric(9) NULL, MailTemplateId3 numeric(9) NULL, EsAvanzada nvarchar(50) NULL)
GO
IF OBJECT_ID('TR_iScheduleConfig_Enc_Id') IS NULL
EXEC ('CREATE TRIGGER TR_iScheduleConfig_Enc_Id ON iScheduleConfig_Enc AFTER INSERT AS UPDATE iScheduleConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iScheduleUserConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iScheduleUserConfig', 'Configuracion de la vista de agenda', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iScheduleUserConfig_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iScheduleUserConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iScheduleUserConfig'
GO
IF OBJECT_ID('iScheduleUserConfig_Enc') IS NULL
CREATE TABLE iScheduleUserConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, INITHOUR nvarchar(10) NULL, FINALHOUR nvarchar(10) NULL, INTERVAL nvarchar(10) NULL, ANTICIPATIONDAYS nvarchar(10) NULL, VIEWEXPIREDACTIVITIES nvarchar(10) NULL, BACKGROUND_CANCELLED_COLOR nvarchar(20) NULL, BACKGROUND_COLOR nvarchar(20) NULL, BACKGROUND_FINISHED_COLOR nvarchar(20) NULL, BACKGROUND_INPROCESS_COLOR nvarchar(20) NULL, BACKGROUND_FINALIZADO_COLOR nvarchar(20) NULL, DURATION_CANCELLED_COLOR nvarchar(20) NULL, DURATION_COLOR nvarchar(20) NULL, DURATION_FINISHED_COLOR nvarchar(20) NULL, DURATION_INPROCESS_COLOR nvarchar(20) NULL, DURATION_FINALIZADO_COLOR nvarchar(20) NULL, TEXT_CANCELLED_COLOR nvarchar(20) NULL, TEXT_COLOR nvarchar(20) NULL, TEXT_FINISHED_COLOR nvarchar(20) NULL, TEXT_INPROCESS_COLOR nvarchar(20) NULL, TEXT_FINALIZADO_COLOR nvarchar(20) NULL, GROUP_TYPE numeric(9) NULL, ACTIVE_VIEW_TYPE numeric(9) NULL)
GO
IF OBJECT_ID('TR_iScheduleUserConfig_Enc_Id') IS NULL
EXEC ('CREATE TRIGGER TR_iScheduleUserConfig_Enc_Id ON iScheduleUserConfig_Enc AFTER INSERT AS UPDATE iScheduleUserConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iSemaphoreConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iSemaphoreConfig', 'Configuraciones de semaforos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iSemaphoreConfig_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iSemaphoreConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iSemaphoreConfig'
GO
IF OBJECT_ID('iSemaphoreConfig_Enc') IS NULL
CREATE TABLE iSemaphoreConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Code nvarchar(50) NULL, Name nvarchar(255) NULL, Description nvarchar(255) NULL, ScheduleId numeric(9) NULL, WorkspaceId numeric(9) NULL, FilterVerde numeric(9) NULL, FilterAmarillo numeric(9) NULL, FilterRojo numeric(9) NULL, GreenReportId numeric(9) NULL, YellowReportId numeric(9) NULL, RedReportId numeric(9) NULL, PrincipalReportId numeric(9) NULL, GreenDescription nvarchar(255) NULL, YellowDescription nvarchar(255) NULL, RedDescription nvarchar(255) NULL, UsarAgenda numeric(9) NULL)
GO
IF OBJECT_ID('TR_iSemaphoreConfig_Enc_Id') IS NULL
EXEC ('CREATE TRIGGER TR_iSemaphoreConfig_Enc_Id ON iSemaphoreConfig_Enc AFTER INSERT AS UPDATE iSemaphoreConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'TemplatePages_Sist')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('TemplatePages_Sist', 'Paginas de las plantillas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'TemplatePages_Sist_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'TemplatePages_Sist')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'TemplatePages_Sist'
GO
IF OBJECT_ID('TemplatePages_Sist_Enc') IS NULL
CREATE TABLE TemplatePages_Sist_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, TemplateId numeric(9) NULL, Nombre_Pagina nvarchar(255) NULL, Numero_Pagina_Txt nvarchar(255) NULL, Numero_Pagina numeric(9) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'iTriggersSQL')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iTriggersSQL', 'Triggers SQL de los libros', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'tSQLTriggers', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'iTriggersSQL')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iTriggersSQL'
GO
IF OBJECT_ID('tSQLTriggers') IS NULL
CREATE TABLE tSQLTriggers (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID numeric(9) NULL, Name nvarchar(128) NULL, Description nvarchar(255) NULL, Code nvarchar(50) NULL, TriggerScript nvarchar(MAX) NULL, BookNameTrigger nvarchar(100) NULL, IsTriggerInserted numeric(9) NULL, IsTriggerUpdated numeric(9) NULL, IsTriggerDeleted numeric(9) NULL)
GO
IF OBJECT_ID('TR_tSQLTriggers_ID') IS NULL
EXEC ('CREATE TRIGGER TR_tSQLTriggers_ID ON tSQLTriggers AFTER INSERT AS UPDATE tSQLTriggers SET ID = NUM_DOC WHERE ID IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eLayoutConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eLayoutConfig', 'Layouts de archivos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'eLayoutConfig_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eLayoutConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eLayoutConfig'
GO
IF OBJECT_ID('eLayoutConfig_Enc') IS NULL
CREATE TABLE eLayoutConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Name nvarchar(255) NULL, Description nvarchar(255) NULL, FileExtention nvarchar(20) NULL, SeparationType numeric(9) NULL, Separator nvarchar(10) NULL, EndLine nvarchar(10) NULL, DecimalSeparator nvarchar(10) NULL)
GO
IF OBJECT_ID('TR_eLayoutConfig_Enc_Id') IS NULL
EXEC ('CREATE TRIGGER TR_eLayoutConfig_Enc_Id ON eLayoutConfig_Enc AFTER INSERT AS UPDATE eLayoutConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eLayoutFieldConfig')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eLayoutFieldConfig', 'Campos de los layouts de archivos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'eLayoutFieldConfig_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eLayoutFieldConfig')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eLayoutFieldConfig'
GO
IF OBJECT_ID('eLayoutFieldConfig_Enc') IS NULL
CREATE TABLE eLayoutFieldConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, eLayoutBookConfigId numeric(9) NULL, FieldName nvarchar(128) NULL, ValueIndex numeric(9) NULL, ValueLenght numeric(9) NULL, IsMandatory bit NULL)
GO
IF OBJECT_ID('TR_eLayoutFieldConfig_Enc_Id') IS NULL
EXEC ('CREATE TRIGGER TR_eLayoutFieldConfig_Enc_Id ON eLayoutFieldConfig_Enc AFTER INSERT AS UPDATE eLayoutFieldConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eLayoutFieldValidation')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eLayoutFieldValidation', 'Validaciones de los campos de layouts', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'eLayoutFieldValidation_Enc', NULL, GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eLayoutFieldValidation')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eLayoutFieldValidation'
GO
IF OBJECT_ID('eLayoutFieldValidation_Enc') IS NULL
CREATE TABLE eLayoutFieldValidation_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, eLayoutFieldConfigId numeric(9) NULL, LevelRisk float NULL, MessageAlert nvarchar(255) NULL, ComparatorType numeric(9) NULL, ComparatorValue nvarchar(255) NULL, Regex nvarchar(255) NULL)
GO
IF OBJECT_ID('TR_eLayoutFieldValidation_Enc_Id') IS NULL
EXEC ('CREATE TRIGGER TR_eLayoutFieldValidation_Enc_Id ON eLayoutFieldValidation_Enc AFTER INSERT AS UPDATE eLayoutFieldValidation_Enc SET Id = NUM_DOC WHERE Id IS NULL')
GO
-- Template filters (InternalBooks/CLS_TemplateFilters): header and detail rows; ID numbers a filter.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'TemplateFilters_Sist')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('TemplateFilters_Sist', 'Filtros de las plantillas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'TemplateFilters_Sist', 'TemplateFilters_Sist_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'TemplateFilters_Sist')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'TemplateFilters_Sist'
GO
IF OBJECT_ID('TemplateFilters_Sist') IS NULL
CREATE TABLE TemplateFilters_Sist (FILTER_KEY int IDENTITY PRIMARY KEY, ID int NULL, AUTHOR nvarchar(50) NULL, TEMPLATEID int NULL, FILTERSELECTION nvarchar(4000) NULL, FILTERDESCRIPTION nvarchar(1000) NULL, MODIFIEDQUERY int NULL, BORN datetime NULL)
GO
IF OBJECT_ID('TR_TemplateFilters_Sist_ID') IS NULL
EXEC ('CREATE TRIGGER TR_TemplateFilters_Sist_ID ON TemplateFilters_Sist AFTER INSERT AS UPDATE TemplateFilters_Sist SET ID = FILTER_KEY WHERE ID IS NULL')
GO
IF OBJECT_ID('TemplateFilters_Sist_Det') IS NULL
CREATE TABLE TemplateFilters_Sist_Det (ID int NULL, AUTHOR nvarchar(50) NULL, VARIABLENAME nvarchar(128) NULL, CONCATENA nvarchar(10) NULL, FIELDDESCRIPTION nvarchar(255) NULL, FIELDNAME nvarchar(128) NULL, FIELDBOOKTYPE nvarchar(50) NULL, SECTIONTYPE nvarchar(50) NULL, OPERATOR nvarchar(20) NULL, DEFVALUE nvarchar(255) NULL, ASK int NULL, ENVIROMENTVAR int NULL, FIELDHELPID int NULL, OBLIGATORIO int NULL, BORN datetime NULL)
GO
-- Users, by initials (CLS_PasosFlujoDeTrabajoDAL.TBL_Usuarios).
IF OBJECT_ID('Usuarios') IS NULL
CREATE TABLE Usuarios (Id int IDENTITY(1,1) NOT NULL PRIMARY KEY, Iniciales nvarchar(20) NULL)
GO
-- Schedule configurations as the schedules read them, and the detail keyed by each schedule's code (idr).
IF OBJECT_ID('iScheduleConfig_EncInst') IS NULL
EXEC ('CREATE VIEW iScheduleConfig_EncInst AS SELECT * FROM iScheduleConfig_Enc')
GO
IF OBJECT_ID('scheduledetailinst') IS NULL
CREATE TABLE scheduledetailinst (idr numeric(9) NOT NULL)
GO
-- Default books (eBOOK/DataLayer/DefaultBooks).
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eCountry')
BEGIN
SET IDENTITY_INSERT CONF_BLOQ ON
INSERT INTO CONF_BLOQ (ID_BLOQ, Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES (1000, 'eCountry', 'Paises', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eCountry_Enc', 'eCountry_Det', GETDATE(), GETDATE())
SET IDENTITY_INSERT CONF_BLOQ OFF
END
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eCountry')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eCountry'
GO
IF OBJECT_ID('eCountry_Enc') IS NULL
CREATE TABLE eCountry_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Name04 nvarchar(100) NULL, Abbreviation04 nvarchar(50) NULL, CBID numeric(9) NULL)
GO
IF OBJECT_ID('eCountry_Det') IS NULL
CREATE TABLE eCountry_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eEstate')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eEstate', 'Estados', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eEstate_Enc', 'eEstate_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eEstate')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eEstate'
GO
IF OBJECT_ID('eEstate_Enc') IS NULL
CREATE TABLE eEstate_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, ES_05 nvarchar(100) NULL, ES_02 nvarchar(50) NULL, ES_03 numeric(9) NULL)
GO
IF OBJECT_ID('eEstate_Det') IS NULL
CREATE TABLE eEstate_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eSucurOrders')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eSucurOrders', 'Sucursales', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eSucurOrders_Enc', 'eSucurOrders_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eSucurOrders')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eSucurOrders'
GO
IF OBJECT_ID('eSucurOrders_Enc') IS NULL
CREATE TABLE eSucurOrders_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID numeric(9) NULL, STREET nvarchar(150) NULL, LOCALITY nvarchar(100) NULL, POSTAL_CODE numeric(9) NULL, EMAIL nvarchar(150) NULL, FAX nvarchar(50) NULL, SETTLEMENT nvarchar(100) NULL, STATE nvarchar(100) NULL, NO_EXTERIOR nvarchar(20) NULL, NO_INTERIOR nvarchar(20) NULL, SUCURSAL nvarchar(150) NULL, IDESTADO numeric(9) NULL, PHONE_1 nvarchar(50) NULL, PHONE_2 nvarchar(50) NULL)
GO
IF OBJECT_ID('eSucurOrders_Det') IS NULL
CREATE TABLE eSucurOrders_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eVisit')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eVisit', 'Visitas', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eVisit_Enc', 'eVisit_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eVisit')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eVisit'
GO
IF OBJECT_ID('eVisit_Enc') IS NULL
CREATE TABLE eVisit_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, VISIT_ID numeric(9) NULL, USER_ID07 numeric(9) NULL, IP_ADDRESS07 nvarchar(50) NULL)
GO
IF OBJECT_ID('eVisit_Det') IS NULL
CREATE TABLE eVisit_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eClient')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eClient', 'Clientes', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'BOOK$eClient', 'BOOK$eClient_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eClient')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eClient'
GO
IF OBJECT_ID('BOOK$eClient') IS NULL
CREATE TABLE BOOK$eClient (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, cli_id numeric(9) NULL, cli_clave nvarchar(50) NULL, rfc nvarchar(20) NULL, razon_social nvarchar(255) NULL, nombre_comercial nvarchar(255) NULL, calle nvarchar(150) NULL, codigo_postal numeric(9) NULL, colonia nvarchar(100) NULL, giro_id numeric(9) NULL, email nvarchar(150) NULL, estado nvarchar(100) NULL, ejecutivo numeric(9) NULL, empr_padre numeric(9) NULL, estado_id numeric(9) NULL, activo int NULL, localidad nvarchar(100) NULL, segmento_id numeric(9) NULL, municipio nvarchar(100) NULL, no_exterior nvarchar(20) NULL, no_interior nvarchar(20) NULL, pais nvarchar(100) NULL, referencia nvarchar(255) NULL, rfc_tipo int NULL, status_id numeric(9) NULL, web nvarchar(255) NULL, Observaciones nvarchar(MAX) NULL, DiasCredito int NULL, Telefono nvarchar(50) NULL, Fax nvarchar(50) NULL, Pais2 numeric(9) NULL, Telefono2 nvarchar(50) NULL, ControlInterno nvarchar(50) NULL, DescDepartamento nvarchar(150) NULL, Departamento nvarchar(50) NULL, DescCtaContable nvarchar(150) NULL, ClaveCliente nvarchar(50) NULL, ClaveProveedor nvarchar(50) NULL, CveCtaContable nvarchar(50) NULL, cxpFormaPago nvarchar(50) NULL, CtaDestSAT nvarchar(50) NULL, BancoDestNalSAT nvarchar(100) NULL, BancoDestExtranjeroSAT nvarchar(100) NULL, NumCtaPago nvarchar(50) NULL, ValidaCtaContable int NULL, Grupo nvarchar(50) NULL, CveFlujoPagosClientes int NULL, CveFlujoPagosProv int NULL, ValInterna nvarchar(50) NULL, TagId numeric(9) NULL, name nvarchar(150) NULL, sincuenta int NULL, tieneasientos int NULL)
GO
IF OBJECT_ID('BOOK$eClient_Det') IS NULL
CREATE TABLE BOOK$eClient_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eTrabajador')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eTrabajador', 'Trabajadores', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'rstProcnasa_cfgCatalogo_eTrabajador_Nuevo', 'rstProcnasa_cfgCatalogo_eTrabajador_Nuevo_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eTrabajador')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eTrabajador'
GO
IF OBJECT_ID('rstProcnasa_cfgCatalogo_eTrabajador_Nuevo') IS NULL
CREATE TABLE rstProcnasa_cfgCatalogo_eTrabajador_Nuevo (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Calle nvarchar(150) NULL, Clave nvarchar(50) NULL, CodigoPostal numeric(9) NULL, Colonia nvarchar(100) NULL, CoreBusinessId numeric(9) NULL, Email nvarchar(150) NULL, Estado nvarchar(100) NULL, ExecutiveId numeric(9) NULL, FatherId numeric(9) NULL, IdEstado numeric(9) NULL, IsActive int NULL, Localidad nvarchar(100) NULL, MarketSegmentId numeric(9) NULL, Municipio nvarchar(100) NULL, NoExterior nvarchar(20) NULL, NoInterior nvarchar(20) NULL, NombreComercial nvarchar(255) NULL, Pais nvarchar(100) NULL, RazonSocial nvarchar(255) NULL, Referencia nvarchar(255) NULL, RFC nvarchar(20) NULL, RFCType int NULL, StatusId numeric(9) NULL, Web nvarchar(255) NULL, Observaciones nvarchar(MAX) NULL, CreditDays int NULL, StateType nvarchar(50) NULL, IdPais numeric(9) NULL, Telefono nvarchar(50) NULL)
GO
IF OBJECT_ID('rstProcnasa_cfgCatalogo_eTrabajador_Nuevo_Det') IS NULL
CREATE TABLE rstProcnasa_cfgCatalogo_eTrabajador_Nuevo_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eContacto')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eContacto', 'Contactos de trabajadores', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eContacto_Enc', 'eContacto_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eContacto')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eContacto'
GO
IF OBJECT_ID('eContacto_Enc') IS NULL
CREATE TABLE eContacto_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, TrabajadorId numeric(9) NULL, Nombre nvarchar(150) NULL)
GO
IF OBJECT_ID('eContacto_Det') IS NULL
CREATE TABLE eContacto_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eLineaNegocio')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eLineaNegocio', 'Lineas de negocio', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eLineaNegocio_Enc', 'eLineaNegocio_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eLineaNegocio')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eLineaNegocio'
GO
IF OBJECT_ID('eLineaNegocio_Enc') IS NULL
CREATE TABLE eLineaNegocio_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Nombre nvarchar(100) NULL)
GO
IF OBJECT_ID('eLineaNegocio_Det') IS NULL
CREATE TABLE eLineaNegocio_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eEjecutivoCuenta')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eEjecutivoCuenta', 'Ejecutivos de cuenta', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eEjecutivoCuenta_Enc', 'eEjecutivoCuenta_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eEjecutivoCuenta')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eEjecutivoCuenta'
GO
IF OBJECT_ID('eEjecutivoCuenta_Enc') IS NULL
CREATE TABLE eEjecutivoCuenta_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Codigo nvarchar(50) NULL, IdEjecutivo numeric(9) NULL, Employee_Id numeric(9) NULL, Nombre nvarchar(150) NULL, Descripcion nvarchar(255) NULL)
GO
IF OBJECT_ID('eEjecutivoCuenta_Det') IS NULL
CREATE TABLE eEjecutivoCuenta_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eRamoNegocio')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eRamoNegocio', 'Ramos de negocio', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eRamoNegocio_Enc', 'eRamoNegocio_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eRamoNegocio')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eRamoNegocio'
GO
IF OBJECT_ID('eRamoNegocio_Enc') IS NULL
CREATE TABLE eRamoNegocio_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Nombre nvarchar(100) NULL)
GO
IF OBJECT_ID('eRamoNegocio_Det') IS NULL
CREATE TABLE eRamoNegocio_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eEmployee')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eEmployee', 'Empleados', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eEmployee', 'eEmployee_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eEmployee')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eEmployee'
GO
IF OBJECT_ID('eEmployee') IS NULL
CREATE TABLE eEmployee (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, PK_eEmployee numeric(9) NULL, RFC nvarchar(20) NULL, RazonSocial nvarchar(255) NULL, Nombre nvarchar(255) NULL, RFCEmpresa nvarchar(20) NULL, RegistroPatronal nvarchar(50) NULL, Curp nvarchar(20) NULL, NumEmpleado nvarchar(50) NULL, NumSeguridadSocial nvarchar(50) NULL, Departamento nvarchar(100) NULL, Puesto nvarchar(100) NULL, RiesgoPuesto nvarchar(50) NULL, TipoRegimen nvarchar(50) NULL, TipoContrato nvarchar(50) NULL, TipoJornada nvarchar(50) NULL, Sindicalizado nvarchar(10) NULL, Antiguedad nvarchar(50) NULL, FechaInicioRelLaboral datetime NULL, SalarioBaseCotApor numeric(18,2) NULL, SalarioDiarioIntegrado numeric(18,2) NULL, PeriodicidadPago nvarchar(50) NULL, MetodoDePago nvarchar(50) NULL, Banco nvarchar(100) NULL, CuentaBancaria nvarchar(50) NULL, ClaveEntFed nvarchar(10) NULL, AgrupadorSAT nvarchar(50) NULL, EstatusMigracionEspirit bit NULL, CLAVE_EMPRESA nvarchar(50) NULL, CLAVE_SUCURSAL nvarchar(50) NULL, CLAVE_DEPARTAMENTO nvarchar(50) NULL, CLAVE_PUESTO nvarchar(50) NULL, CLAVE_CENTROC nvarchar(50) NULL)
GO
IF OBJECT_ID('eEmployee_Det') IS NULL
CREATE TABLE eEmployee_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eEmployeeUser')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eEmployeeUser', 'Empleados usuarios finales', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eEmployeeUser_Enc', 'eEmployeeUser_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eEmployeeUser')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eEmployeeUser'
GO
IF OBJECT_ID('eEmployeeUser_Enc') IS NULL
CREATE TABLE eEmployeeUser_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, ClientId numeric(9) NULL, StateId numeric(9) NULL, IsActive int NULL, IsWhoDecides int NULL, City nvarchar(100) NULL, RFC nvarchar(20) NULL, NumEmpleado nvarchar(50) NULL, District nvarchar(100) NULL, Email nvarchar(150) NULL, Extension nvarchar(20) NULL, Fax nvarchar(50) NULL, FaxExtension nvarchar(20) NULL, Name nvarchar(150) NULL, Password nvarchar(100) NULL, Position nvarchar(100) NULL, PostCode nvarchar(10) NULL, Street nvarchar(150) NULL, Telephone nvarchar(50) NULL, Telephone2 nvarchar(50) NULL, UserName nvarchar(100) NULL, DirectoryCode nvarchar(50) NULL, Empresa nvarchar(150) NULL, Notas nvarchar(MAX) NULL, AdminUser int NULL)
GO
IF OBJECT_ID('eEmployeeUser_Det') IS NULL
CREATE TABLE eEmployeeUser_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eEndUserCompany')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eEndUserCompany', 'Empresas de usuarios finales', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eEndUserCompany_Enc', 'eEndUserCompany_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eEndUserCompany')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eEndUserCompany'
GO
IF OBJECT_ID('eEndUserCompany_Enc') IS NULL
CREATE TABLE eEndUserCompany_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, ClientId numeric(9) NULL, CompanyName nvarchar(150) NULL)
GO
IF OBJECT_ID('eEndUserCompany_Det') IS NULL
CREATE TABLE eEndUserCompany_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF COL_LENGTH('eStatus_Enc', 'Id') IS NULL
ALTER TABLE eStatus_Enc ADD Id numeric(9) NULL
GO
-- CHK_NET satellite programs (CLS_SatelliteDAL): serial key and expiry stored encrypted; SOFTWARE_INFO their installed versions.
IF OBJECT_ID('MINETRA_SATELLITES') IS NULL
CREATE TABLE MINETRA_SATELLITES (PROGRAMCODE NVARCHAR(50) NOT NULL, SERIALKEY NVARCHAR(500) NULL, CREATIONDATE DATETIME NULL DEFAULT (GETDATE()), ISACTIVE BIT NULL DEFAULT (1), EXPIRATIONDATE NVARCHAR(500) NULL, VERSION NVARCHAR(50) NULL)
GO
IF OBJECT_ID('SOFTWARE_INFO') IS NULL
CREATE TABLE SOFTWARE_INFO (PROGRAMCODE NVARCHAR(50) NOT NULL, VERSION NVARCHAR(50) NULL, LASTUPDATE DATETIME NULL)
GO
-- The local licence record (CLS_LocalLicense): one row, every field encrypted.
IF OBJECT_ID('DBMINETRA_CLIENT_INFO') IS NULL
CREATE TABLE DBMINETRA_CLIENT_INFO (CLIENT_ID NVARCHAR(500) NULL, CLIENT_TYPE NVARCHAR(500) NULL, EXPIRATION_DATE NVARCHAR(500) NULL, IS_LIBRARY NVARCHAR(500) NULL, LAST_VERIFICATION NVARCHAR(500) NULL, LICENSE_CODE NVARCHAR(500) NULL, LICENSE_ID NVARCHAR(500) NULL, LICENSE_STATUS NVARCHAR(500) NULL, LICENSE_TYPE NVARCHAR(500) NULL, MAX_PROJECTS NVARCHAR(500) NULL, MAX_USERS NVARCHAR(500) NULL, PROD_VERSION NVARCHAR(500) NULL, PROJECT_ID NVARCHAR(500) NULL, PROJECT_NAME NVARCHAR(500) NULL)
GO
-- Default books of sales and accounting, registered in the catalogue with
-- CLS_MAESTRA's layout; the key column the classes read is computed from the document number.
-- Products (CLS_ProductDAO): ID is the document number; CLS_ProductDAO's constants name the columns.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eProduct')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eProduct', 'Productos', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eProduct_Enc', 'eProduct_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eProduct')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eProduct'
GO
IF OBJECT_ID('eProduct_Enc') IS NULL
CREATE TABLE eProduct_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID AS (NUM_DOC), CATEGORY_ID numeric(9) NULL, CODE nvarchar(50) NULL, NAME nvarchar(200) NULL, DESCRIPTION nvarchar(500) NULL, PRICE decimal(18,4) NULL, TAX decimal(18,4) NULL, CURRENCY_ID numeric(9) NULL, ACCOUNT_NUMBER nvarchar(50) NULL, BAR_CODE nvarchar(50) NULL, MEASURE_UNIT nvarchar(50) NULL, FACTOR_CONVERSION nvarchar(50) NULL, CLAVE_INGREDIENTE nvarchar(50) NULL, PRECIO_MIN decimal(18,4) NULL, PRECIO_MAX decimal(18,4) NULL, IEPS_PROD decimal(18,4) NULL, AfectaExist int NULL, CLAVE_PROD_SERV nvarchar(20) NULL, CLAVE_UNIDAD nvarchar(20) NULL, DESCUENTO decimal(18,4) NULL, VALIDA_CTA_CONTABLE bit NULL, PROVEEDOR nvarchar(20) NULL, NAME_PROVEEDOR nvarchar(255) NULL)
GO
IF OBJECT_ID('eProduct_Det') IS NULL
CREATE TABLE eProduct_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- Product categories (CLS_ProductCategoryDAO): CategoryId is the document number; Activo 1 active.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eProductCategory')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eProductCategory', 'Categorias de productos', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eProductCategory_Enc', 'eProductCategory_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eProductCategory')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eProductCategory'
GO
IF OBJECT_ID('eProductCategory_Enc') IS NULL
CREATE TABLE eProductCategory_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, CategoryId AS (NUM_DOC), Code nvarchar(50) NULL, Description nvarchar(500) NULL, Nombre nvarchar(200) NULL, ParentCategoryId numeric(9) NULL, Activo int NULL)
GO
IF OBJECT_ID('eProductCategory_Det') IS NULL
CREATE TABLE eProductCategory_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- The company profile, read and written by CLS_CompanyDAO and CLS_CompaniaDAO, each under its own names
-- for the exterior and interior numbers and the phones; Id and doc are the document number, st 1 an active row.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eFact_CompanyInfo')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eFact_CompanyInfo', 'Datos de la empresa', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eFact_CompanyInfo_Enc', 'eFact_CompanyInfo_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eFact_CompanyInfo')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eFact_CompanyInfo'
GO
IF OBJECT_ID('eFact_CompanyInfo_Enc') IS NULL
CREATE TABLE eFact_CompanyInfo_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), doc AS (NUM_DOC), st int NOT NULL DEFAULT (1), RFC nvarchar(20) NULL, RazonSocial nvarchar(255) NULL, NombreComercial nvarchar(255) NULL, Calle nvarchar(255) NULL, NoExterior nvarchar(50) NULL, NoInterior nvarchar(50) NULL, NumeroExterior nvarchar(50) NULL, NumeroInterior nvarchar(50) NULL, Colonia nvarchar(100) NULL, Localidad nvarchar(100) NULL, Municipio nvarchar(100) NULL, Estado nvarchar(100) NULL, Pais nvarchar(100) NULL, CodigoPostal nvarchar(10) NULL, Referencia nvarchar(255) NULL, Telefono nvarchar(50) NULL, Telefono1 nvarchar(50) NULL, Telefono2 nvarchar(50) NULL, Fax nvarchar(50) NULL, Correo nvarchar(150) NULL, Web nvarchar(255) NULL)
GO
IF OBJECT_ID('eFact_CompanyInfo_Det') IS NULL
CREATE TABLE eFact_CompanyInfo_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- Chart of accounts (CLS_CuentaContableDAL): NivelSum 8 a detail account; sumoDetalle 's' summary, 'd' detail
-- (procedure actualiza_niveles_ctacont writes it, with the NivelN/TextoNivelN of each account's ancestors).
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eCuentaContable')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eCuentaContable', 'Catalogo de cuentas contables', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eCuentaContable_Enc', 'eCuentaContable_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eCuentaContable')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eCuentaContable'
GO
IF OBJECT_ID('eCuentaContable_Enc') IS NULL
CREATE TABLE eCuentaContable_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC), CveCtaContable nvarchar(50) NULL, Descripcion nvarchar(255) NULL, TipoCuenta smallint NULL, NivelSum smallint NULL, CategoriaCuenta nvarchar(50) NULL, CveCtaEquivalencia nvarchar(50) NULL, CodAgrupacionSAT nvarchar(50) NULL, CodigoBancoSAT nvarchar(50) NULL, CtaBeneficiario nvarchar(50) NULL, IdCuentaPadre numeric(9) NULL, Nivel1 nvarchar(50) NULL, Nivel2 nvarchar(50) NULL, Nivel3 nvarchar(50) NULL, Nivel4 nvarchar(50) NULL, Nivel5 nvarchar(50) NULL, Nivel6 nvarchar(50) NULL, Nivel7 nvarchar(50) NULL, Nivel8 nvarchar(50) NULL, TextoNivel1 nvarchar(255) NULL, TextoNivel2 nvarchar(255) NULL, TextoNivel3 nvarchar(255) NULL, TextoNivel4 nvarchar(255) NULL, TextoNivel5 nvarchar(255) NULL, TextoNivel6 nvarchar(255) NULL, TextoNivel7 nvarchar(255) NULL, TextoNivel8 nvarchar(255) NULL, EsDolares bit NULL, CveCtaComplementaria nvarchar(50) NULL, sumoDetalle char(1) NULL)
GO
IF OBJECT_ID('eCuentaContable_Det') IS NULL
CREATE TABLE eCuentaContable_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- Journal entries (CLS_PolizaDAL writes its rows itself): one row per line of an entry, Id the row's key,
-- Folio the entry's folio (CLS_MatriculaDal), ModSource the book, Debe/Haber its amounts.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'ePoliza')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ePoliza', 'Polizas contables', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'ePoliza', 'ePoliza_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'ePoliza')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ePoliza'
GO
IF OBJECT_ID('ePoliza') IS NULL
CREATE TABLE ePoliza (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (CVE_ENC), FechaCap datetime NULL, ModSource numeric(9) NULL, FechaMod datetime NULL, UsuarioMod nvarchar(50) NULL, HoraCap nvarchar(20) NULL, HoraMod nvarchar(20) NULL, IdCorreoFactura numeric(9) NULL, CveEmpresa nvarchar(20) NULL, CveBusqueda1 nvarchar(50) NULL, CveBusqueda2 nvarchar(50) NULL, Estatus nvarchar(20) NULL, CveCtaContable nvarchar(50) NULL, CveDepartamento nvarchar(20) NULL, Serie_Referencia nvarchar(20) NULL, EstatusDet nvarchar(20) NULL, TipoMovto nvarchar(20) NULL, CveFlujo nvarchar(20) NULL, RFC nvarchar(20) NULL, Config nvarchar(20) NULL, Moneda nvarchar(10) NULL, DescripCuenta nvarchar(255) NULL, ReferenciaMovto nvarchar(100) NULL, ReferPoliza nvarchar(255) NULL, UUID_Timbre nvarchar(100) NULL, FechaPoliza datetime NULL, FechaMovto datetime NULL, FechaDocto datetime NULL, Folio int NULL, NumPoliza int NULL, IdCapturaContable numeric(9) NULL, NumMovto int NULL, Debe decimal(18,2) NULL, Haber decimal(18,2) NULL, [Factura-Referencia] nvarchar(50) NULL, YearInt int NULL, MonthInt int NULL, MesSinfExport int NULL, INV_TipoDoc int NULL, INV_NoDoc int NULL, INV_IdSupplier int NULL, IdGuardata int NULL, TotalXML decimal(18,2) NULL, IdGrupoXMLs int NULL, IdProcesoImportacion int NULL, Paridad decimal(18,4) NULL, CopaConceptoServicio nvarchar(100) NULL, _nombre_archivo nvarchar(255) NULL, Status nvarchar(20) NULL)
GO
IF OBJECT_ID('ePoliza_Det') IS NULL
CREATE TABLE ePoliza_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- Banks (CLS_BankDAL).
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eBank')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eBank', 'Bancos', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eBank_Enc', 'eBank_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eBank')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eBank'
GO
IF OBJECT_ID('eBank_Enc') IS NULL
CREATE TABLE eBank_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC))
GO
IF OBJECT_ID('eBank_Det') IS NULL
CREATE TABLE eBank_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- The accounting schema contactual (CLS_CuentaContableDAL.DeleteCuenta and its account queries): the chart's
-- table under that schema, the financial statements' lines (cat_tabest_det: an account's key as fieldvalue)
-- and their detail (det_tab_est: idfiel 24 an account's id as cantidad).
IF SCHEMA_ID('contactual') IS NULL
EXEC ('CREATE SCHEMA contactual')
GO
IF OBJECT_ID('contactual.eCuentaContable_Enc') IS NULL
CREATE SYNONYM contactual.eCuentaContable_Enc FOR dbo.eCuentaContable_Enc
GO
IF OBJECT_ID('contactual.cat_tabest_det') IS NULL
CREATE TABLE contactual.cat_tabest_det (nombre nvarchar(255) NULL, fieldvalue nvarchar(255) NULL)
GO
IF OBJECT_ID('contactual.det_tab_est') IS NULL
CREATE TABLE contactual.det_tab_est (nombre nvarchar(255) NULL, idfiel int NULL, cantidad decimal(18,2) NULL)
GO
-- Yearly balances by account (CLS_SaldoDAL.GetSaldosInvert reads a year's; sp_Arma_Restructura writes them).
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'eSaldo')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eSaldo', 'Saldos contables', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'eSaldo_Enc', 'eSaldo_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'eSaldo')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eSaldo'
GO
IF OBJECT_ID('eSaldo_Enc') IS NULL
CREATE TABLE eSaldo_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (CVE_ENC), [Año] int NULL, Mes int NULL, CveCtaContable nvarchar(50) NULL, Cargos decimal(18,2) NULL, Abonos decimal(18,2) NULL, Saldo decimal(18,2) NULL)
GO
IF OBJECT_ID('eSaldo_Det') IS NULL
CREATE TABLE eSaldo_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
-- Trial balance of a period (CLS_SaldoDAL.BalanzaDeComprobacion) over the journal entries (ePoliza): per account,
-- its balance before month @Mes of year @Anio, the month's debits (Cargos) and credits (Abonos) and its balance
-- at the month's end; @CtaContable keeps the accounts under that key. The report variants the other
-- parameters choose (@Ejecutar, @Edo, @SHCP, @Concepto, @Catalogo) have no form here.
IF OBJECT_ID('SP_BalanzaComprobacion') IS NULL
EXEC ('CREATE PROCEDURE SP_BalanzaComprobacion @Mes INT, @Anio INT, @Ejecutar NVARCHAR(50) = '''', @Edo INT = 0, @SHCP INT = 0, @Concepto NVARCHAR(255) = '''', @CtaContable NVARCHAR(50) = '''', @Catalogo NVARCHAR(50) = ''''
AS
BEGIN
    SET NOCOUNT ON
    SELECT p.CveCtaContable, MAX(c.Descripcion) AS Descripcion,
        SUM(CASE WHEN p.MonthInt < @Mes THEN ISNULL(p.Debe, 0) - ISNULL(p.Haber, 0) ELSE 0 END) AS SaldoInicial,
        SUM(CASE WHEN p.MonthInt = @Mes THEN ISNULL(p.Debe, 0) ELSE 0 END) AS Cargos,
        SUM(CASE WHEN p.MonthInt = @Mes THEN ISNULL(p.Haber, 0) ELSE 0 END) AS Abonos,
        SUM(ISNULL(p.Debe, 0) - ISNULL(p.Haber, 0)) AS SaldoFinal
    FROM ePoliza p LEFT JOIN eCuentaContable_Enc c ON c.CveCtaContable = p.CveCtaContable
    WHERE p.YearInt = @Anio AND p.MonthInt <= @Mes AND (ISNULL(@CtaContable, '''') = '''' OR p.CveCtaContable LIKE @CtaContable + ''%'')
    GROUP BY p.CveCtaContable
    ORDER BY p.CveCtaContable
END')
GO
-- Closing of a period (CLS_SaldoDAL.BalanzaDeComprobacionCierre): writes the year's balances up to month @Mes
-- into the eSaldo book, one row per account, and gives them.
IF OBJECT_ID('sp_Arma_Restructura') IS NULL
EXEC ('CREATE PROCEDURE sp_Arma_Restructura @Mes INT, @Anio INT
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM eSaldo_Enc WHERE [Año] = @Anio
    INSERT INTO eSaldo_Enc (CVE_BLOQ, [Año], Mes, CveCtaContable, Cargos, Abonos, Saldo)
    SELECT (SELECT Cve_bloq FROM p_Bloques WHERE Nombre_bloq = ''eSaldo''), @Anio, @Mes, p.CveCtaContable, SUM(ISNULL(p.Debe, 0)), SUM(ISNULL(p.Haber, 0)), SUM(ISNULL(p.Debe, 0) - ISNULL(p.Haber, 0))
    FROM ePoliza p
    WHERE p.YearInt = @Anio AND p.MonthInt <= @Mes
    GROUP BY p.CveCtaContable
    SELECT [Año], Mes, CveCtaContable, Cargos, Abonos, Saldo FROM eSaldo_Enc WHERE [Año] = @Anio ORDER BY CveCtaContable
END')
GO
-- Purchases and their lines (CLS_ProductDAO.GetReport lists the products bought: a line's Id is its product's),
-- and the product list (eProductList) that report starts from.
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'ePurchases')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ePurchases', 'Compras', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'ePurchases_Enc', 'ePurchases_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'ePurchases')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ePurchases'
GO
IF OBJECT_ID('ePurchases_Enc') IS NULL
CREATE TABLE ePurchases_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id AS (NUM_DOC))
GO
IF OBJECT_ID('ePurchases_Det') IS NULL
CREATE TABLE ePurchases_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'ePurchaseDetails')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ePurchaseDetails', 'Partidas de compras', 'ENABLED', 'False', 0, 0, 0, 0, 0, 'ePurchaseDetails_Enc', 'ePurchaseDetails_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'ePurchaseDetails')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ePurchaseDetails'
GO
IF OBJECT_ID('ePurchaseDetails_Enc') IS NULL
CREATE TABLE ePurchaseDetails_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL)
GO
IF OBJECT_ID('ePurchaseDetails_Det') IS NULL
CREATE TABLE ePurchaseDetails_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL)
GO
IF OBJECT_ID('eProductList') IS NULL
EXEC ('CREATE VIEW eProductList AS SELECT ID AS Id, NAME, CODE FROM eProduct_Enc')
GO
-- Virtual books and file imports
IF OBJECT_ID('MINETRA_CONF_TRANSF_VIRTUAL') IS NULL
CREATE TABLE MINETRA_CONF_TRANSF_VIRTUAL (UID int IDENTITY(1,1) NOT NULL PRIMARY KEY, UCVE_BLOQ int NULL, USERVIDOR nvarchar(128) NULL, UUSUARIO nvarchar(128) NULL, UPASSWORD nvarchar(128) NULL, UDATABASE nvarchar(128) NULL, UTABSCHEMA nvarchar(128) NULL, UTABLE nvarchar(128) NULL, UKEYCOL nvarchar(128) NULL, UTABEQUI nvarchar(128) NULL, USTOREDPRO nvarchar(128) NULL, UAVANCEACT int NULL, USEFILE int NULL, FILENAME nvarchar(500) NULL, WORKSHET nvarchar(128) NULL, PROTOCOLO nvarchar(20) NULL, PUERTO int NULL, SERVICE_NAME nvarchar(128) NULL, PROVEEDORBD int NULL, UVOLADMIN_PADRE int NULL)
GO
IF OBJECT_ID('TB_FILES_VIRTUAL_CONF') IS NULL
CREATE TABLE TB_FILES_VIRTUAL_CONF (ID_TB_FILES_VIRTUAL_CONF int IDENTITY(1,1) NOT NULL PRIMARY KEY, CVE_BLOQ int NULL, ID_DOCUMENTO int NULL, HOJA_TRABAJO nvarchar(128) NULL, DES_BLOQ nvarchar(255) NULL, ULT_IMPORT datetime NULL, ULT_ARCHIVO nvarchar(500) NULL, INC_COL nvarchar(10) NULL, NOM_COL nvarchar(128) NULL, TIP_COL nvarchar(30) NULL, KEY_COL nvarchar(10) NULL, ORIGINATOR_COL nvarchar(128) NULL)
GO
IF OBJECT_ID('SYS_DYNAMIC_IMPORT') IS NULL
CREATE TABLE SYS_DYNAMIC_IMPORT (BOOK_CODE_NU int NULL, TEMPLATE_CODE_NU int NULL, BOOK_NAME_TX nvarchar(255) NULL, WORKSHEET_NAME_TX nvarchar(128) NULL, IMPORT_FILE_TX nvarchar(500) NULL, INCLUDE_YN nvarchar(10) NULL, COLUMN_NAME_TX nvarchar(128) NULL, ORIGINAL_NAME_TX nvarchar(128) NULL, COLUMN_TYPE_TX nvarchar(30) NULL, KEY_COLUMN_YN nvarchar(10) NULL, LENGTH_NU int NULL, IMPORT_DATE_DT datetime NULL)
GO
IF OBJECT_ID('SP_GEN_CONFIG_FILE') IS NULL
EXEC ('CREATE PROCEDURE SP_GEN_CONFIG_FILE @BOOK_CODE int, @TEMPLATE_CODE int, @BOOK_NAME nvarchar(255)
AS
DELETE FROM SYS_DYNAMIC_IMPORT WHERE BOOK_CODE_NU = @BOOK_CODE AND TEMPLATE_CODE_NU = @TEMPLATE_CODE AND BOOK_NAME_TX = @BOOK_NAME')
GO
IF NOT EXISTS (SELECT 1 FROM CONF_BLOQ WHERE Name = 'HdrDetImport_Sist')
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('HdrDetImport_Sist', 'Importaciones encabezado-detalle', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'HdrDetImport_Sist_Enc', 'HdrDetImport_Sist_Det', GETDATE(), GETDATE())
GO
IF NOT EXISTS (SELECT 1 FROM p_Bloques WHERE Nombre_bloq = 'HdrDetImport_Sist')
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'HdrDetImport_Sist'
GO
IF OBJECT_ID('HdrDetImport_Sist_Enc') IS NULL
CREATE TABLE HdrDetImport_Sist_Enc (HdrDetImport_SistId int IDENTITY(1,1) NOT NULL PRIMARY KEY, Id AS (HdrDetImport_SistId), Actualizb_Usuario nvarchar(50) NULL, Actualizb_RegistroId int NULL, Actualizb_AtributoId int NULL, Actualizb_FormatoCampoDinamicoId int NULL, Actualizb_LibroImportacionId int NULL, Actualizb_BorradoId int NULL)
GO
IF OBJECT_ID('HdrDetImport_Sist_Det') IS NULL
CREATE TABLE HdrDetImport_Sist_Det (HdrDetImport_Sist_DetId int IDENTITY(1,1) NOT NULL PRIMARY KEY, HdrDetImport_SistId int NULL, Actualizb_Usuario nvarchar(50) NULL, ConfigType nvarchar(20) NULL, SourceField nvarchar(128) NULL, TargetField nvarchar(128) NULL, Actualizb_BorradoId int NULL)
GO
IF OBJECT_ID('Libro') IS NULL
CREATE TABLE Libro (Libro1Id int NOT NULL PRIMARY KEY, Nombre nvarchar(255) NULL, Actualizb_BorradoId int NULL)
GO
IF OBJECT_ID('Super_Libros') IS NULL
CREATE TABLE Super_Libros (SUPER_LibrosId int NOT NULL PRIMARY KEY, Nombre nvarchar(255) NULL)
GO
IF OBJECT_ID('CAT_AYUDACAPTURA') IS NULL
CREATE TABLE CAT_AYUDACAPTURA (ID int IDENTITY(1,1) NOT NULL PRIMARY KEY, Tab_Ayuda nvarchar(128) NULL, Campo_Ayuda nvarchar(128) NULL, Enc_DetAyuda int NULL, Tipo_Ayuda nvarchar(20) NULL, Cve_Bloq int NULL, Tab_Bloq nvarchar(128) NULL, Num_Doc int NULL, TipoSec nvarchar(128) NULL, Enc_Det int NULL, Campo nvarchar(128) NULL, Dato int NULL)
GO
IF OBJECT_ID('sic_conf_bloq') IS NULL
CREATE TABLE sic_conf_bloq (ccomi int NOT NULL PRIMARY KEY, bnombre_procedimiento nvarchar(128) NULL)
GO
IF SCHEMA_ID('PROCNASA') IS NULL
EXEC ('CREATE SCHEMA PROCNASA')
GO
IF OBJECT_ID('PROCNASA.sic_conf_tab') IS NULL
CREATE TABLE PROCNASA.sic_conf_tab (tcons int IDENTITY(1,1) NOT NULL PRIMARY KEY, tnombre nvarchar(255) NULL, tnom_tab nvarchar(128) NULL)
GO
