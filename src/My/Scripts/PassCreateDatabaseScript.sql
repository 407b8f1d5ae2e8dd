-- Pass database: users, permissions, groups and messages.
CREATE TABLE tbl_USUARIO (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    INICIALES NVARCHAR(20) NULL,
    LOGIN NVARCHAR(50) NULL,
    NOMBRE NVARCHAR(100) NULL,
    PASSWORD NVARCHAR(256) NULL,
    CODIGO NVARCHAR(20) NULL,
    EMAIL NVARCHAR(100) NULL,
    DIAS NVARCHAR(20) NULL,
    DIA_INICIAL SMALLINT NULL,
    DIA_FINAL SMALLINT NULL,
    HORA_INICIAL DATETIME2 NULL,
    HORA_FINAL DATETIME2 NULL,
    NIVEL INT NULL,
    ID_JEFE INT NULL,
    ID_PUESTO INT NULL,
    USA_CORREO INT NULL
)
GO
CREATE TABLE tca_system (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CODE NVARCHAR(50) NOT NULL,
    DESCRIPTION NVARCHAR(200) NULL,
    WORKINGPATH NVARCHAR(260) NULL
)
GO
CREATE TABLE tca_permission (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SYSTEM_ID INT NOT NULL,
    PERMISSION_INDEX INT NOT NULL,
    DESCRIPTION NVARCHAR(200) NULL
)
GO
CREATE TABLE tca_user_permission (
    USER_ID INT NOT NULL,
    PERMISSION_ID INT NOT NULL,
    PRIMARY KEY (USER_ID, PERMISSION_ID)
)
GO
CREATE TABLE tca_Permiso_Project (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Iniciales NVARCHAR(20) NOT NULL,
    Permiso NVARCHAR(100) NOT NULL DEFAULT '',
    Indice INT NULL,
    Indice_Custom INT NULL,
    Activo BIT NULL
)
GO
CREATE TABLE tca_Permiso_Auditoria (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Tipo_Objeto INT NULL,
    Id_Objeto NVARCHAR(20) NULL,
    Nivel INT NULL,
    Significado NVARCHAR(10) NULL,
    Usuario INT NULL
)
GO
CREATE TABLE ABCP_RELGROUPUSER (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    GROUPID INT NULL,
    USERID INT NULL,
    STATUS INT NULL,
    CREATEDATE DATETIME NULL,
    CREATEUSER NVARCHAR(50) NULL,
    MODEL_LICENCE NVARCHAR(100) NULL
)
GO
CREATE TABLE Consfnd_message (
    messageid INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    messagetypeid INT NULL,
    status INT NULL,
    werecip_id INT NULL,
    sender_id INT NULL,
    sendercomp_id NVARCHAR(100) NULL,
    messagedate DATETIME NULL,
    messagehour NVARCHAR(20) NULL,
    creationhour NVARCHAR(20) NULL,
    lastupdate DATETIME NULL,
    needreadconfirmation BIT NULL,
    text1 NVARCHAR(80) NULL,
    text2 NVARCHAR(80) NULL,
    text3 NVARCHAR(80) NULL,
    initialdate DATETIME NULL,
    finaldate DATETIME NULL,
    initialhour NVARCHAR(8) NULL,
    asunto NVARCHAR(200) NULL,
    ubicacion NVARCHAR(200) NULL,
    scheduleCode NVARCHAR(50) NULL,
    activityid INT NULL,
    htmlfield NVARCHAR(4000) NULL,
    idconfirmationmessage INT NULL,
    destinomails NVARCHAR(4000) NULL,
    ayuda1id INT NULL,
    ayuda2id INT NULL,
    ayuda3id INT NULL,
    ayuda1 NVARCHAR(200) NULL,
    ayuda2 NVARCHAR(200) NULL,
    ayuda3 NVARCHAR(200) NULL,
    IdMensajeElementos INT NULL
)
GO
-- Agenda appointments of a user; the flagged ones are listed as messages, so a row also carries
-- the message columns they are read with.
CREATE TABLE CONSFND_CITASAGENDA (
    CITAAGENDAID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    cronoid INT NULL,
    codigo INT NULL,
    USUARIOCITAID INT NULL,
    ESTADOID INT NULL,
    FLAGGED INT NULL,
    ANOINICIO VARCHAR(4) NULL,
    MESINICIO VARCHAR(2) NULL,
    DIAINICIO VARCHAR(2) NULL,
    initialhour NVARCHAR(8) NULL,
    messageid INT NULL,
    messagetypeid INT NULL,
    status INT NULL,
    werecip_id INT NULL,
    sender_id INT NULL,
    sendercomp_id NVARCHAR(100) NULL,
    messagedate DATETIME NULL,
    messagehour NVARCHAR(20) NULL,
    needreadconfirmation BIT NULL,
    text1 NVARCHAR(80) NULL,
    text2 NVARCHAR(80) NULL,
    text3 NVARCHAR(80) NULL,
    initialdate DATETIME NULL,
    finaldate DATETIME NULL,
    asunto NVARCHAR(200) NULL,
    ubicacion NVARCHAR(200) NULL,
    scheduleCode NVARCHAR(50) NULL,
    activityid INT NULL,
    htmlfield NVARCHAR(4000) NULL,
    idconfirmationmessage INT NULL,
    destinomails NVARCHAR(4000) NULL
)
GO
CREATE TABLE CONSFND_CRONOSGROUP (
    cronoid INT NULL,
    cronogroupid INT NULL,
    CODIGO INT NULL
)
GO
CREATE TABLE LOCKED_MAC (
    MAC NVARCHAR(50) NOT NULL,
    RETRIES INT NOT NULL,
    INFO_EQUIPO NVARCHAR(200) NULL
)
GO
-- CHK_NET the code of each user's corporate group (CLS_ProceduresDbDAL.AddCorpInfoColumn).
ALTER TABLE tbl_USUARIO ADD GRUPO_USUARIO NVARCHAR(50) NULL
GO
