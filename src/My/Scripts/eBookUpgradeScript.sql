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
IF OBJECT_ID('Documentos_Det') IS NULL
CREATE TABLE Documentos_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1), Concatenado varchar(1000) NULL,
    ir_doc_num_Doc int NULL, CODIGO_LORVAVEX int NULL, ID_GUID uniqueidentifier NULL, DESCRIPCION nvarchar(255) NULL)
-- issue 8: CRM and Front books.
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
-- issue 8: default books and the activity states the CRM reports read.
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
-- issue 14: DefaultBooks I books.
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
