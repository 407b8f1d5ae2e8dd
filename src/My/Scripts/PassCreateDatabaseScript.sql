-- Pass database: users, permissions, groups and messages.
CREATE TABLE tbl_USUARIO (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    INICIALES NVARCHAR(20) NULL
)
GO
