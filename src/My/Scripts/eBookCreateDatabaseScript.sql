-- System (eBook) database: the book catalogue and the tables of the registered books.
-- Book registry read by CLS_MAESTRA and eBOOK.DataLayer.Functions: one row per book, Cve_bloq its id,
-- NOMBRE_ALT its header table, NOMBRE_DET its detail table.
CREATE TABLE p_Bloques (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Cve_bloq INT NOT NULL,
    Nombre_bloq NVARCHAR(100) NOT NULL,
    NOMBRE_ALT NVARCHAR(128) NULL,
    NOMBRE_DET NVARCHAR(128) NULL
)
GO
-- Book configuration (CLS_Conf_Bloq). Id is the same number as ID_BLOQ.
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
CREATE TABLE CONF_MODULOS (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NAME NVARCHAR(100) NULL
)
GO
-- Accounts of a book (human, mechanical and partner codes with their validity periods).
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
CREATE TABLE BLM_BAJA_INACTIVO_CUENTA (
    humano NVARCHAR(50) NULL,
    mecanico NVARCHAR(50) NULL,
    socc NVARCHAR(50) NULL
)
GO
CREATE TABLE CONF_BLOQ_CONCEPTOS (
    BOOKID INT NULL
)
GO
CREATE TABLE LAYOUT_BLOQ (
    ID_BLOQ INT NULL
)
GO
CREATE TABLE SYSTEM_EVENTS (
    ACTIVE BIT NULL,
    ENTITY_REFERENCE INT NULL
)
GO
-- Id of a book by its name (CLS_Conf_Bloq.GetBookId); NULL when there is none.
CREATE FUNCTION dbo.GetBookId (@BookName NVARCHAR(100))
RETURNS INT
AS
BEGIN
    RETURN (SELECT TOP 1 ID_BLOQ FROM CONF_BLOQ WHERE Name = @BookName ORDER BY ID_BLOQ)
END
GO
-- Internal book iSpecialEvent_Sist (InternalBooks/CLS_BookSpecialEvent): catalogue rows and tables.
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iSpecialEvent_Sist', 'Eventos especiales de los libros', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iSpecialEvent_Sist_Enc', 'iSpecialEvent_Sist_Det', GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iSpecialEvent_Sist'
GO
CREATE TABLE iSpecialEvent_Sist_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1) )
GO
ALTER TABLE iSpecialEvent_Sist_Enc ADD Concatenado varchar(1000) NULL
GO
ALTER TABLE iSpecialEvent_Sist_Enc ADD BookId numeric(9) NULL
GO
ALTER TABLE iSpecialEvent_Sist_Enc ADD ViewId numeric(9) NULL
GO
ALTER TABLE iSpecialEvent_Sist_Enc ADD EventTypeId numeric(9) NULL
GO
ALTER TABLE iSpecialEvent_Sist_Enc ADD xBookDelegateName nvarchar(MAX) NULL
GO
ALTER TABLE iSpecialEvent_Sist_Enc ADD InParameters nvarchar(MAX) NULL
GO
ALTER TABLE iSpecialEvent_Sist_Enc ADD OutParameters nvarchar(MAX) NULL
GO
CREATE TABLE iSpecialEvent_Sist_Det (idDet numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), CVE_ENC numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, ACTUALIZADO bit, USUARIO char(20), CONT_DET int DEFAULT (1))
GO
ALTER TABLE iSpecialEvent_Sist_Det ADD Concatenado varchar(1000) NULL
GO
-- issue 17: InternalBooks II. Internal books written through the book engine (catalogue rows, header
-- tables with CLS_MAESTRA's fixed fields); a book whose classes read or write an id column gets it
-- numbered from NUM_DOC when the row is inserted.
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iPasosFlujoDeTrabajo', 'Pasos de los flujos de trabajo de firmas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'flujodepasos', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iPasosFlujoDeTrabajo'
GO
CREATE TABLE flujodepasos (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, IdCiclo numeric(9) NULL, ClavePaso nvarchar(50) NULL, Nombre nvarchar(255) NULL, Descripcion nvarchar(MAX) NULL, OrdenDelPaso numeric(9) NULL, PermiteImportarDocto bit NULL, DigitalizaParaFirmar bit NULL, ReglasPaso nvarchar(MAX) NULL)
GO
CREATE TRIGGER TR_flujodepasos_Id ON flujodepasos AFTER INSERT AS UPDATE flujodepasos SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iGruposFirmantes', 'Grupos firmantes de los pasos de un ciclo', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'GruposFirmantes', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iGruposFirmantes'
GO
CREATE TABLE GruposFirmantes (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, CicloId numeric(9) NULL, PasoFlujoTrabajo nvarchar(50) NULL, Firmante bit NULL)
GO
CREATE TRIGGER TR_GruposFirmantes_Id ON GruposFirmantes AFTER INSERT AS UPDATE GruposFirmantes SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iGrupos', 'Grupos de usuarios de un ciclo', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'grupos', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iGrupos'
GO
CREATE TABLE grupos (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, CicloId numeric(9) NULL, ClavePaso nvarchar(50) NULL, Nombre nvarchar(255) NULL)
GO
CREATE TRIGGER TR_grupos_Id ON grupos AFTER INSERT AS UPDATE grupos SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iGruposUsuarios', 'Usuarios de cada grupo', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'GruposUsuarios', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iGruposUsuarios'
GO
CREATE TABLE GruposUsuarios (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, IdGrupo numeric(9) NULL, IdUsuario numeric(9) NULL)
GO
CREATE TRIGGER TR_GruposUsuarios_Id ON GruposUsuarios AFTER INSERT AS UPDATE GruposUsuarios SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('dbCONF_CAPTURAS', 'Configuraciones de capturas (polizas)', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'dbCONF_CAPTURAS_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'dbCONF_CAPTURAS'
GO
CREATE TABLE dbCONF_CAPTURAS_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, idManual numeric(9) NULL, Folio_Actual numeric(18) NULL, IdLibro numeric(9) NULL, Codigo nvarchar(50) NULL, Nombre nvarchar(255) NULL, Estatus nvarchar(20) NULL, IdPlantilla numeric(9) NULL, IdSistemaContable numeric(9) NULL)
GO
CREATE TRIGGER TR_dbCONF_CAPTURAS_Enc_idManual ON dbCONF_CAPTURAS_Enc AFTER INSERT AS UPDATE dbCONF_CAPTURAS_Enc SET idManual = NUM_DOC WHERE idManual IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('dbCONF_CAPTURAScampos', 'Campos de las configuraciones de capturas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'dbCONF_CAPTURAScampos_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'dbCONF_CAPTURAScampos'
GO
CREATE TABLE dbCONF_CAPTURAScampos_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, cfg_idconfig numeric(9) NULL, cfg_fieldname nvarchar(128) NULL, cfg_fieldtype nvarchar(50) NULL, cfg_sectiontype nvarchar(50) NULL, cfg_charge nvarchar(5) NULL, cfg_credit nvarchar(5) NULL, cfg_groupfield nvarchar(5) NULL, cfg_isidcaptura nvarchar(5) NULL)
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ProceduresDb', 'Procedimientos almacenados', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'ProceduresDb_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ProceduresDb'
GO
CREATE TABLE ProceduresDb_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Code nvarchar(50) NULL, Name nvarchar(128) NULL, Description nvarchar(255) NULL, StoredProcedure nvarchar(MAX) NULL)
GO
CREATE TRIGGER TR_ProceduresDb_Enc_Id ON ProceduresDb_Enc AFTER INSERT AS UPDATE ProceduresDb_Enc SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ProductoSatelite', 'Productos satelite y submodulos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'ProductoSatelite', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ProductoSatelite'
GO
CREATE TABLE ProductoSatelite (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID numeric(9) NULL, LShortName nvarchar(100) NULL, Version nvarchar(50) NULL, Description nvarchar(255) NULL, URL nvarchar(255) NULL, EXEFile nvarchar(255) NULL, Icono nvarchar(255) NULL)
GO
CREATE TRIGGER TR_ProductoSatelite_ID ON ProductoSatelite AFTER INSERT AS UPDATE ProductoSatelite SET ID = NUM_DOC WHERE ID IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('ProgramParameters', 'Parametros de los procedimientos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'ProgramParameters_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'ProgramParameters'
GO
CREATE TABLE ProgramParameters_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID numeric(9) NULL, COMPARATOR nvarchar(50) NULL, DESCRIPTION nvarchar(255) NULL, NAME nvarchar(128) NULL, DEFAULTVALUE nvarchar(255) NULL, ENVIRONMENTVARIABLE numeric(9) NULL, FIELDTYPE nvarchar(50) NULL, IDHELP numeric(9) NULL, PROCEDUREID numeric(9) NULL, MANDATORY numeric(9) NULL, READ_ONLY nvarchar(5) NULL, TYPE nvarchar(50) NULL)
GO
CREATE TRIGGER TR_ProgramParameters_Enc_ID ON ProgramParameters_Enc AFTER INSERT AS UPDATE ProgramParameters_Enc SET ID = NUM_DOC WHERE ID IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('Agenda_Sistema', 'Agenda del sistema', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'Agenda_Sistema_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'Agenda_Sistema'
GO
CREATE TABLE Agenda_Sistema_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID numeric(9) NULL, F_Creacion datetime NULL, ACTIVIDAD_TIPO nvarchar(100) NULL, SUBACTIVIDAD_TIPO nvarchar(100) NULL, USUARIO_ASIGNADO nvarchar(50) NULL, SUPERVISOR nvarchar(50) NULL, SUPERVISOR2 nvarchar(50) NULL, ASIGNADO_POR nvarchar(50) NULL, COMENTARIO nvarchar(MAX) NULL, F_Cancelacion datetime NULL, FECHA_FIN datetime NULL, FECHA_ESTIMADA datetime NULL, F_Modificacion datetime NULL, F_PROGRAMADA datetime NULL, F_Reprogramacion datetime NULL, FECHA_INICIO datetime NULL, HORA_INICIO nvarchar(10) NULL, MINUTO_INICIO nvarchar(10) NULL, AYUDA1 nvarchar(255) NULL, AYUDA1_ID numeric(9) NULL, AYUDA2 nvarchar(255) NULL, AYUDA2_ID numeric(9) NULL, AYUDA3 nvarchar(255) NULL, AYUDA3_ID numeric(9) NULL, ALTA_PRIORIDAD nvarchar(50) NULL, ESTADO numeric(9) NULL, NU_AGENDA nvarchar(100) NULL, ENTERADO numeric(9) NULL, RESULTADO nvarchar(MAX) NULL, META nvarchar(MAX) NULL, TODO_EL_DIA numeric(9) NULL, LUGAR nvarchar(255) NULL, PORCENTAJE_COMPLETADO numeric(9) NULL, RECORDATORIO nvarchar(255) NULL, TIPO numeric(9) NULL, TEXTO1 nvarchar(255) NULL, NUMERICO1 numeric(18,4) NULL, NUMERICO2 numeric(18,4) NULL, NUMERICO3 numeric(18,4) NULL, NUMERICO4 numeric(18,4) NULL, NUMERICO5 numeric(18,4) NULL, NUMERICO6 numeric(18,4) NULL, Referencia_ID numeric(9) NULL)
GO
CREATE TRIGGER TR_Agenda_Sistema_Enc_ID ON Agenda_Sistema_Enc AFTER INSERT AS UPDATE Agenda_Sistema_Enc SET ID = NUM_DOC WHERE ID IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iScheduleConfig', 'Configuraciones de agendas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iScheduleConfig_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iScheduleConfig'
GO
CREATE TABLE iScheduleConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, BookId numeric(9) NULL, Code nvarchar(50) NULL, Description nvarchar(255) NULL, Help1Id numeric(9) NULL, Help2Id numeric(9) NULL, Help3Id numeric(9) NULL, Name nvarchar(255) NULL, IsPublic numeric(9) NULL, ViewName nvarchar(128) NULL, SeguimientoAlTerminar bit NULL, Notificar bit NULL, CampoFiltroHelp2 nvarchar(128) NULL, ValorFiltroHelp2 nvarchar(255) NULL, FiltroCadenaHelp2 nvarchar(255) NULL, ReportId1 numeric(9) NULL, ReportId2 numeric(9) NULL, ReportId3 numeric(9) NULL, MailTemplateId1 numeric(9) NULL, MailTemplateId2 numeric(9) NULL, MailTemplateId3 numeric(9) NULL, EsAvanzada nvarchar(50) NULL)
GO
CREATE TRIGGER TR_iScheduleConfig_Enc_Id ON iScheduleConfig_Enc AFTER INSERT AS UPDATE iScheduleConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iScheduleUserConfig', 'Configuracion de la vista de agenda', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iScheduleUserConfig_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iScheduleUserConfig'
GO
CREATE TABLE iScheduleUserConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, INITHOUR nvarchar(10) NULL, FINALHOUR nvarchar(10) NULL, INTERVAL nvarchar(10) NULL, ANTICIPATIONDAYS nvarchar(10) NULL, VIEWEXPIREDACTIVITIES nvarchar(10) NULL, BACKGROUND_CANCELLED_COLOR nvarchar(20) NULL, BACKGROUND_COLOR nvarchar(20) NULL, BACKGROUND_FINISHED_COLOR nvarchar(20) NULL, BACKGROUND_INPROCESS_COLOR nvarchar(20) NULL, BACKGROUND_FINALIZADO_COLOR nvarchar(20) NULL, DURATION_CANCELLED_COLOR nvarchar(20) NULL, DURATION_COLOR nvarchar(20) NULL, DURATION_FINISHED_COLOR nvarchar(20) NULL, DURATION_INPROCESS_COLOR nvarchar(20) NULL, DURATION_FINALIZADO_COLOR nvarchar(20) NULL, TEXT_CANCELLED_COLOR nvarchar(20) NULL, TEXT_COLOR nvarchar(20) NULL, TEXT_FINISHED_COLOR nvarchar(20) NULL, TEXT_INPROCESS_COLOR nvarchar(20) NULL, TEXT_FINALIZADO_COLOR nvarchar(20) NULL, GROUP_TYPE numeric(9) NULL, ACTIVE_VIEW_TYPE numeric(9) NULL)
GO
CREATE TRIGGER TR_iScheduleUserConfig_Enc_Id ON iScheduleUserConfig_Enc AFTER INSERT AS UPDATE iScheduleUserConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iSemaphoreConfig', 'Configuraciones de semaforos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'iSemaphoreConfig_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iSemaphoreConfig'
GO
CREATE TABLE iSemaphoreConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Code nvarchar(50) NULL, Name nvarchar(255) NULL, Description nvarchar(255) NULL, ScheduleId numeric(9) NULL, WorkspaceId numeric(9) NULL, FilterVerde numeric(9) NULL, FilterAmarillo numeric(9) NULL, FilterRojo numeric(9) NULL, GreenReportId numeric(9) NULL, YellowReportId numeric(9) NULL, RedReportId numeric(9) NULL, PrincipalReportId numeric(9) NULL, GreenDescription nvarchar(255) NULL, YellowDescription nvarchar(255) NULL, RedDescription nvarchar(255) NULL, UsarAgenda numeric(9) NULL)
GO
CREATE TRIGGER TR_iSemaphoreConfig_Enc_Id ON iSemaphoreConfig_Enc AFTER INSERT AS UPDATE iSemaphoreConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('TemplatePages_Sist', 'Paginas de las plantillas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'TemplatePages_Sist_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'TemplatePages_Sist'
GO
CREATE TABLE TemplatePages_Sist_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, TemplateId numeric(9) NULL, Nombre_Pagina nvarchar(255) NULL, Numero_Pagina_Txt nvarchar(255) NULL, Numero_Pagina numeric(9) NULL)
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('iTriggersSQL', 'Triggers SQL de los libros', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'tSQLTriggers', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'iTriggersSQL'
GO
CREATE TABLE tSQLTriggers (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, ID numeric(9) NULL, Name nvarchar(128) NULL, Description nvarchar(255) NULL, Code nvarchar(50) NULL, TriggerScript nvarchar(MAX) NULL, BookNameTrigger nvarchar(100) NULL, IsTriggerInserted numeric(9) NULL, IsTriggerUpdated numeric(9) NULL, IsTriggerDeleted numeric(9) NULL)
GO
CREATE TRIGGER TR_tSQLTriggers_ID ON tSQLTriggers AFTER INSERT AS UPDATE tSQLTriggers SET ID = NUM_DOC WHERE ID IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eLayoutConfig', 'Layouts de archivos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'eLayoutConfig_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eLayoutConfig'
GO
CREATE TABLE eLayoutConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, Name nvarchar(255) NULL, Description nvarchar(255) NULL, FileExtention nvarchar(20) NULL, SeparationType numeric(9) NULL, Separator nvarchar(10) NULL, EndLine nvarchar(10) NULL, DecimalSeparator nvarchar(10) NULL)
GO
CREATE TRIGGER TR_eLayoutConfig_Enc_Id ON eLayoutConfig_Enc AFTER INSERT AS UPDATE eLayoutConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eLayoutFieldConfig', 'Campos de los layouts de archivos', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'eLayoutFieldConfig_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eLayoutFieldConfig'
GO
CREATE TABLE eLayoutFieldConfig_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, eLayoutBookConfigId numeric(9) NULL, FieldName nvarchar(128) NULL, ValueIndex numeric(9) NULL, ValueLenght numeric(9) NULL, IsMandatory bit NULL)
GO
CREATE TRIGGER TR_eLayoutFieldConfig_Enc_Id ON eLayoutFieldConfig_Enc AFTER INSERT AS UPDATE eLayoutFieldConfig_Enc SET Id = NUM_DOC WHERE Id IS NULL
GO
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('eLayoutFieldValidation', 'Validaciones de los campos de layouts', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'eLayoutFieldValidation_Enc', NULL, GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'eLayoutFieldValidation'
GO
CREATE TABLE eLayoutFieldValidation_Enc (CVE_ENC numeric(9) IDENTITY PRIMARY KEY, CVE_BLOQ numeric(9), NUM_DOC numeric(9), FHA_ALTA datetime DEFAULT (getdate()), FHA_CAMBIO datetime, USUARIO nvarchar(50), ULTIMOUSR nvarchar(50), ACTUALIZADO bit, NUMDOCPADRE numeric(9) DEFAULT (0), BLQPADRE numeric(9) DEFAULT (0), CONT_ENC int DEFAULT (1), Concatenado varchar(1000) NULL, Id numeric(9) NULL, eLayoutFieldConfigId numeric(9) NULL, LevelRisk float NULL, MessageAlert nvarchar(255) NULL, ComparatorType numeric(9) NULL, ComparatorValue nvarchar(255) NULL, Regex nvarchar(255) NULL)
GO
CREATE TRIGGER TR_eLayoutFieldValidation_Enc_Id ON eLayoutFieldValidation_Enc AFTER INSERT AS UPDATE eLayoutFieldValidation_Enc SET Id = NUM_DOC WHERE Id IS NULL
GO
-- Template filters (InternalBooks/CLS_TemplateFilters): header and detail rows; ID numbers a filter.
INSERT INTO CONF_BLOQ (Name, Description, Status, IsMonthlyBook, IsVirtualBook, IsWorkSpace, IsInternalBook, IsExcelBook, IsForModule, HeaderTableName, DetailTableName, CreateDate, LastModification)
VALUES ('TemplateFilters_Sist', 'Filtros de las plantillas', 'ENABLED', 'False', 0, 0, 1, 0, 0, 'TemplateFilters_Sist', 'TemplateFilters_Sist_Det', GETDATE(), GETDATE())
GO
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE Name = 'TemplateFilters_Sist'
GO
CREATE TABLE TemplateFilters_Sist (FILTER_KEY int IDENTITY PRIMARY KEY, ID int NULL, AUTHOR nvarchar(50) NULL, TEMPLATEID int NULL, FILTERSELECTION nvarchar(4000) NULL, FILTERDESCRIPTION nvarchar(1000) NULL, MODIFIEDQUERY int NULL, BORN datetime NULL)
GO
CREATE TRIGGER TR_TemplateFilters_Sist_ID ON TemplateFilters_Sist AFTER INSERT AS UPDATE TemplateFilters_Sist SET ID = FILTER_KEY WHERE ID IS NULL
GO
CREATE TABLE TemplateFilters_Sist_Det (ID int NULL, AUTHOR nvarchar(50) NULL, VARIABLENAME nvarchar(128) NULL, CONCATENA nvarchar(10) NULL, FIELDDESCRIPTION nvarchar(255) NULL, FIELDNAME nvarchar(128) NULL, FIELDBOOKTYPE nvarchar(50) NULL, SECTIONTYPE nvarchar(50) NULL, OPERATOR nvarchar(20) NULL, DEFVALUE nvarchar(255) NULL, ASK int NULL, ENVIROMENTVAR int NULL, FIELDHELPID int NULL, OBLIGATORIO int NULL, BORN datetime NULL)
GO
-- Users, by initials (CLS_PasosFlujoDeTrabajoDAL.TBL_Usuarios).
CREATE TABLE Usuarios (Id int IDENTITY(1,1) NOT NULL PRIMARY KEY, Iniciales nvarchar(20) NULL)
GO
-- Schedule configurations as the schedules read them, and the detail keyed by each schedule's code (idr).
CREATE VIEW iScheduleConfig_EncInst AS SELECT * FROM iScheduleConfig_Enc
GO
CREATE TABLE scheduledetailinst (idr numeric(9) NOT NULL)
GO
