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
-- issue 10: menus (NIVMEN00 and its access, permission and screen rows), menu options and their files, menu permissions, ribbon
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
