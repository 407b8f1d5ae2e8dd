-- Welravia database: tables the library's Welravia classes use.
CREATE TABLE tbl_BITACORA (
    BITACORALOGS INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FECHA DATETIME NOT NULL DEFAULT (GETDATE()),
    HORA VARCHAR(20) NULL,
    TIPO INT NULL,
    MENSAJE NVARCHAR(4000) NULL,
    ADICIONAL NVARCHAR(4000) NULL,
    ESTACION NVARCHAR(100) NULL,
    USUARIO INT NULL
)
GO
-- Welravia configuration, product version, variables, option types, task lists
CREATE TABLE welravia_version (
    ID_product_info INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    welravia_version NVARCHAR(50) NULL
)
GO
CREATE TABLE MODULE_VARIABLES (
    MODULE_NAME NVARCHAR(100) NOT NULL,
    VARIABLE_NAME NVARCHAR(100) NOT NULL,
    DESCRIPTION NVARCHAR(500) NULL,
    TYPE NVARCHAR(50) NULL,
    CREATE_DATE DATETIME NULL,
    MODE NVARCHAR(50) NULL,
    PRIMARY KEY (MODULE_NAME, VARIABLE_NAME)
)
GO
CREATE TABLE NA_SESS_VARS_CAT (
    Module_Name NVARCHAR(100) NOT NULL,
    Var_Name NVARCHAR(100) NOT NULL,
    Var_Desc NVARCHAR(500) NULL,
    Var_Type NVARCHAR(50) NULL,
    Create_Date DATETIME NULL,
    Var_Mode NVARCHAR(50) NULL,
    PRIMARY KEY (Module_Name, Var_Name)
)
GO
CREATE TABLE RE0040 (
    ID_DE_OPCION INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TIPO_DE_OPCION NVARCHAR(100) NULL,
    RUTA_DEL_ARCHIVO NVARCHAR(500) NULL,
    ICONO NVARCHAR(MAX) NULL
)
GO
CREATE TABLE TASKLIST_HDR (
    TaskList_id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TaskList_Code NVARCHAR(50) NULL,
    TaskList_Name NVARCHAR(100) NULL,
    TaskList_Description NVARCHAR(500) NULL,
    Enabled_Status INT NULL,
    Creation_Date DATETIME NOT NULL DEFAULT (GETDATE()),
    Creation_User NVARCHAR(50) NULL,
    Current_Step INT NULL,
    SilenceMode_Status INT NULL
)
GO
CREATE TABLE TASKLIST_DET (
    TaskList_id INT NOT NULL,
    Item_id INT NOT NULL,
    Item_description NVARCHAR(500) NULL,
    Item_Type_Id INT NULL,
    Item_param NVARCHAR(MAX) NULL,
    Item_Order INT NOT NULL,
    Next_Item_Succ INT NULL,
    Next_Item_Fail INT NULL,
    Enabled_Status INT NULL,
    Execution_Status INT NULL,
    Last_Execution DATETIME NULL,
    Input_Variables NVARCHAR(MAX) NULL,
    Output_Variables NVARCHAR(MAX) NULL,
    PRIMARY KEY (TaskList_id, Item_Order)
)
GO
CREATE TABLE TASKLIST_LOG (
    TASKLIST_ID INT NULL,
    TASKLIST_NAME NVARCHAR(100) NULL,
    ITEM_ID INT NULL,
    ITEM_DESC NVARCHAR(500) NULL,
    ITEM_ORDER INT NULL,
    EVENT_TYPE INT NULL,
    EVENT_DATE DATETIME NULL,
    EVENT_DESC NVARCHAR(1000) NULL,
    EVENT_RESULT INT NULL,
    EVENT_USER NVARCHAR(50) NULL
)
GO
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
-- Menus (NIVMEN00 and its access, permission and screen rows), menu options and their files, menu permissions, ribbon
CREATE TABLE NIVMEN00 (
    EstadoId INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ValorAsociadoId INT NULL,
    CodigoMenu NVARCHAR(50) NULL,
    OpdMen NVARCHAR(100) NULL,
    DesMen NVARCHAR(255) NULL,
    ActMen BIT NULL,
    AlmAcc INT NULL,
    NidAcc INT NULL,
    ShrtMen BIT NULL,
    PrgMen NVARCHAR(50) NULL,
    NrdMen INT NULL,
    presentado INT NULL
)
GO
CREATE TABLE NIVACC00 (
    EstadoId INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    almacc INT NULL,
    nidacc INT NULL,
    valorAsociadoId INT NULL,
    OpdMen NVARCHAR(100) NULL
)
GO
CREATE TABLE NIVPER00 (
    Coduse NVARCHAR(20) NULL,
    estadoId INT NULL,
    nidper INT NULL,
    Pwdper VARBINARY(255) NULL,
    pwper2 VARBINARY(8000) NULL,
    prgmen NVARCHAR(50) NULL,
    presentado INT NULL
)
GO
CREATE TABLE nivfil00 (
    Codpro INT NULL
)
GO
CREATE TABLE ENF_MENUS_OPCIONES (
    ID_Option INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Menu_ID INT NULL,
    Item_Type INT NULL,
    File_Full_Path NVARCHAR(500) NULL,
    Short_Descrip NVARCHAR(100) NULL,
    Long_Descrip NVARCHAR(500) NULL,
    Parameters NVARCHAR(500) NULL,
    Creation_Date DATETIME NULL,
    Modification_Date DATETIME NULL,
    Creation_User NVARCHAR(50) NULL,
    Modification_User NVARCHAR(50) NULL,
    File_Date DATETIME NULL,
    File_Size INT NULL,
    Url_Documentation NVARCHAR(500) NULL,
    Program_Code NVARCHAR(50) NULL,
    Icon VARBINARY(MAX) NULL,
    Record_File VARBINARY(MAX) NULL
)
GO
CREATE TABLE MENU_ACCESS (
    INICIALES NVARCHAR(20) NULL,
    CODE_POSITION NVARCHAR(50) NULL,
    CODE_GROUP NVARCHAR(50) NULL,
    MENU_LOAD_ID INT NULL,
    PERMISION BIT NULL
)
GO
CREATE TABLE DataRibbonItem (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ParentId INT NULL,
    Descripcion NVARCHAR(100) NULL,
    MenuOptionId INT NULL,
    [Order] INT NULL,
    ItemType INT NULL,
    ProgramCode NVARCHAR(50) NULL
)
GO
CREATE VIEW DataRibbonPage AS SELECT ID, Descripcion, ProgramCode FROM dbo.DataRibbonItem WHERE ItemType = 0
GO
CREATE VIEW DataRibbonGroup AS SELECT ID, ParentId AS PageId, Descripcion, ProgramCode FROM dbo.DataRibbonItem WHERE ItemType = 1
GO
CREATE VIEW vi_DataRibbon AS SELECT ID, Descripcion, ProgramCode, ItemType, MenuOptionId AS MenuOption FROM dbo.DataRibbonItem
GO
CREATE VIEW vi_ribbon AS SELECT ID_Option AS MenuOption, Short_Descrip AS Descripcion, Program_Code AS ProgramCode FROM dbo.ENF_MENUS_OPCIONES
GO
CREATE PROCEDURE Pa_insert_NIVMEN00 @ValorAsociadoId INT, @CodigoMenu NVARCHAR(50), @OpdMen NVARCHAR(100), @DesMen NVARCHAR(255), @ActMen BIT, @AlmAcc INT, @NidAcc INT, @ShrtMen BIT, @PrgMen NVARCHAR(50)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO NIVMEN00 (ValorAsociadoId, CodigoMenu, OpdMen, DesMen, ActMen, AlmAcc, NidAcc, ShrtMen, PrgMen)
    VALUES (@ValorAsociadoId, @CodigoMenu, @OpdMen, @DesMen, @ActMen, @AlmAcc, @NidAcc, @ShrtMen, @PrgMen)
    SELECT CAST(SCOPE_IDENTITY() AS INT) AS EstadoId
END
GO
CREATE PROCEDURE Pa_Update_NIVMEN00 @ValorAsociadoId INT, @CodigoMenu NVARCHAR(50), @OpdMen NVARCHAR(100), @DesMen NVARCHAR(255), @ActMen BIT, @AlmAcc INT, @NidAcc INT, @ShrtMen BIT, @PrgMen NVARCHAR(50), @EstadoId INT
AS
BEGIN
    SET NOCOUNT ON
    UPDATE NIVMEN00 SET ValorAsociadoId = @ValorAsociadoId, CodigoMenu = @CodigoMenu, OpdMen = @OpdMen, DesMen = @DesMen, ActMen = @ActMen,
        AlmAcc = @AlmAcc, NidAcc = @NidAcc, ShrtMen = @ShrtMen, PrgMen = @PrgMen
    WHERE EstadoId = @EstadoId
    SELECT @@ROWCOUNT AS RowsUpdated
END
GO
