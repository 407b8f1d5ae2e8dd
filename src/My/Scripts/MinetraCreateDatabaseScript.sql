-- DbMinetra database: corporate groups and users.
CREATE TABLE tbl_GROUP (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DESIGNACION NVARCHAR(50) NULL
)
GO
CREATE TABLE tbl_USUARIO (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOGIN NVARCHAR(50) NULL,
    INICIALES NVARCHAR(20) NULL,
    GRUPO_USUARIO NVARCHAR(50) NULL
)
GO
CREATE TABLE MINETRA_SUPERUSERS (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    INICIALES NVARCHAR(20) NULL,
    LOGIN NVARCHAR(50) NULL,
    NOMBRE NVARCHAR(100) NULL,
    PASSWORD NVARCHAR(256) NULL,
    CODIGO NVARCHAR(20) NULL,
    EMAIL NVARCHAR(100) NULL,
    TELEFONO NVARCHAR(30) NULL,
    DIAS NVARCHAR(20) NULL,
    DIA_INICIAL SMALLINT NULL,
    DIA_FINAL SMALLINT NULL,
    HORA_INICIAL DATETIME2 NULL,
    HORA_FINAL DATETIME2 NULL,
    NIVEL INT NULL,
    ID_JEFE INT NULL,
    ID_PUESTO INT NULL,
    USA_CORREO INT NULL,
    FIT NVARCHAR(10) NULL,
    LICENSE_SERIAL NVARCHAR(100) NULL,
    FECHA_MODIFICACION DATETIME NULL
)
GO
CREATE TABLE OS_LOGS_FITCHECK (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    INITIALS NVARCHAR(20) NULL,
    LICENSE_SERIAL NVARCHAR(100) NULL
)
GO
-- Custom permits of the projects, granted per group (Clave_Grupo) and per project (Clave_Proyecto).
CREATE TABLE tca_Permiso_Project (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Clave_Grupo NVARCHAR(50) NULL,
    Clave_Proyecto NVARCHAR(50) NULL,
    Permiso_Custom NVARCHAR(100) NULL,
    Indice_Custom INT NULL,
    Activo BIT NULL
)
GO
CREATE TABLE LOCKED_MAC (
    MAC NVARCHAR(50) NOT NULL,
    RETRIES INT NOT NULL,
    INFO_EQUIPO NVARCHAR(200) NULL
)
GO
-- The corporate copy of the Welravia configuration (CLS_CONFIG99.GetConfigDbMinetra)
CREATE TABLE [Configuration] (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ClientNme NVARCHAR(150) NULL,
    ClientAddress NVARCHAR(150) NULL,
    RazonSocial NVARCHAR(150) NULL,
    ImageName NVARCHAR(150) NULL,
    [Image] VARBINARY(MAX) NULL,
    SmtpServer NVARCHAR(100) NULL,
    SmtpPort INT NULL,
    SmtpLogin NVARCHAR(50) NULL,
    SmtpPass NVARCHAR(256) NULL,
    SmtpSSL BIT NULL,
    AdministratorEmail NVARCHAR(300) NULL,
    BackupNotification INT NULL,
    BackDayNotification INT NULL,
    BackupDirectory NVARCHAR(100) NULL,
    BackupFrecuency INT NULL,
    LogoFileName NVARCHAR(500) NULL,
    LogoFileData VARBINARY(MAX) NULL,
    IsProxy BIT NULL,
    ProxyServer NVARCHAR(100) NULL,
    ProxyPort INT NULL,
    ProxyDomain NVARCHAR(100) NULL,
    ProxyLogin NVARCHAR(50) NULL,
    ProxyPass NVARCHAR(256) NULL,
    OptionTypeId INT NULL,
    IsTraining BIT NULL,
    LastProductionProjectId INT NULL,
    UserName NVARCHAR(50) NULL
)
GO
-- Satellite products of the installations (InternalBooks/CLS_ProductoSatelliteDAL), their
-- dates per installation, and the audit log it writes.
CREATE TABLE ProductoSatelite (ID int NOT NULL, LicencingDirectory nvarchar(100) NULL, id_Proyecto nvarchar(50) NULL, LShortName nvarchar(100) NULL, Version nvarchar(50) NULL, Description nvarchar(255) NULL, URL nvarchar(255) NULL, EXEFile nvarchar(255) NULL, Icono nvarchar(255) NULL, ExpirationDate datetime NULL, InstallationDate datetime NULL, DateModified datetime NULL)
GO
CREATE TABLE ProductosProyecto (id_ProductoSatelite int NOT NULL, id_Instalacion nvarchar(50) NULL, ExpirationDate datetime NULL, InstallationDate datetime NULL)
GO
CREATE TABLE Bitacora (Id int IDENTITY(1,1) NOT NULL PRIMARY KEY, CreationDate datetime NULL, InstallationDate datetime NULL, DateModified datetime NULL, UserId nvarchar(50) NULL, LShortName nvarchar(100) NULL, NameTable nvarchar(128) NULL, RecordId nvarchar(50) NULL, Action nvarchar(50) NULL, Comments nvarchar(MAX) NULL)
GO
-- CHK_NET the local licence copy (CLS_LocalLicense.SaveDbMinetraLocal).
CREATE TABLE dbminetra_local (clientid NVARCHAR(100) NULL, clienttype NVARCHAR(50) NULL, expirationdate DATETIME NULL, islibrary BIT NULL, license_code NVARCHAR(100) NULL, license_id NVARCHAR(100) NULL, license_status NVARCHAR(50) NULL, license_type NVARCHAR(50) NULL, project_id INT NULL, projectname NVARCHAR(150) NULL, maxprojects INT NULL, maxusers INT NULL, productversion NVARCHAR(50) NULL)
GO
-- The project registry (CLS_Project): the connection fields of each module are stored encrypted.
CREATE TABLE Proyecto (Proy_Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY, Proy_NombreConfig NVARCHAR(150) NULL, Proy_Key NVARCHAR(100) NULL, Proy_FechaCreacion DATETIME NULL DEFAULT (GETDATE()), Proy_eBookDatabase NVARCHAR(500) NULL, Proy_eBookPassword NVARCHAR(500) NULL, Proy_eBookServer NVARCHAR(500) NULL, Proy_eBookUser NVARCHAR(500) NULL, Proy_PasswordDatabase NVARCHAR(500) NULL, Proy_PasswordPassword NVARCHAR(500) NULL, Proy_PasswordServer NVARCHAR(500) NULL, Proy_PasswordUser NVARCHAR(500) NULL, Proy_WelraviaDatabase NVARCHAR(500) NULL, Proy_WelraviaPassword NVARCHAR(500) NULL, Proy_WelraviaServer NVARCHAR(500) NULL, Proy_WelraviaUser NVARCHAR(500) NULL, Proy_RalriRabase NVARCHAR(500) NULL, Proy_MinetraPassword NVARCHAR(500) NULL, Proy_MinetraServer NVARCHAR(500) NULL, Proy_MinetraUser NVARCHAR(500) NULL, Proy_LicenseSerial NVARCHAR(100) NULL, Proy_LicenseObjectId NVARCHAR(100) NULL, Proy_Version NVARCHAR(50) NULL, Proy_Consecutivo INT NULL)
GO
