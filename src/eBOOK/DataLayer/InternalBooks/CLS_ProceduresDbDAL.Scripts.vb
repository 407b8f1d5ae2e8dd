Imports System.Text

Namespace eBook.DataLayer.InternalBooks
    ''' <summary>
    ''' The schema scripts that CHK_NET.DataLayer.CLS_Project runs when it verifies a project's
    ''' databases. Each is one T-SQL batch (no GO lines: SQLDisconectedSchema runs it as one command)
    ''' that creates only what is missing, so running it again changes nothing.
    ''' </summary>
    Partial Public Class CLS_ProceduresDbDAL

        ''' <summary>One statement that adds the column when its table exists and lacks it.</summary>
        Private Shared Function AddColumnScript(TableName As String, ColumnName As String, Definition As String) As String
            Return String.Format("IF OBJECT_ID('{0}') IS NOT NULL AND COL_LENGTH('{0}', '{1}') IS NULL ALTER TABLE [{0}] ADD [{1}] {2}", TableName, ColumnName, Definition)
        End Function

        ''' <summary>System database: the version column of the templates (CONF_DOC.VERSION).</summary>
        Public Shared Function UpdateVersion() As String
            Return AddColumnScript("CONF_DOC", "VERSION", "NVARCHAR(50) NULL")
        End Function

        ''' <summary>System database: the module catalogue CONF_MODULOS.</summary>
        Public Shared Function AddModule() As String
            Return "IF OBJECT_ID('CONF_MODULOS') IS NULL CREATE TABLE CONF_MODULOS (Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY, NAME NVARCHAR(100) NULL)"
        End Function

        ''' <summary>System database: the flag that marks a book as configured for a module.</summary>
        Public Shared Function AddModuleConfig() As String
            Return AddColumnScript("CONF_BLOQ", "IsForModule", "BIT NULL")
        End Function

        ''' <summary>System database: the book's module key, which the book queries join to CONF_MODULOS.</summary>
        Public Shared Function AddModuleSQL() As String
            Return AddColumnScript("CONF_BLOQ", "ModuleId", "INT NULL")
        End Function

        ''' <summary>System database: the name of the module a book belongs to.</summary>
        Public Shared Function AddModuleBook() As String
            Return AddColumnScript("CONF_BLOQ", "ModuleName", "NVARCHAR(100) NULL")
        End Function

        ''' <summary>
        ''' Welravia database: the configuration table (Welravia.DataLayer.CLS_CONFIG99) with its
        ''' print logo columns.
        ''' </summary>
        Public Shared Function SP_UPDATECONFIG99() As String
            Dim script As New StringBuilder
            script.AppendLine("IF OBJECT_ID('Configuration') IS NULL CREATE TABLE [Configuration] (Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY, ClientNme NVARCHAR(150) NULL, ClientAddress NVARCHAR(150) NULL, RazonSocial NVARCHAR(150) NULL, ImageName NVARCHAR(150) NULL, [Image] VARBINARY(MAX) NULL, SmtpServer NVARCHAR(100) NULL, SmtpPort INT NULL, SmtpLogin NVARCHAR(50) NULL, SmtpPass NVARCHAR(256) NULL, SmtpSSL BIT NULL, AdministratorEmail NVARCHAR(300) NULL, BackupNotification INT NULL, BackDayNotification INT NULL, BackupDirectory NVARCHAR(100) NULL, BackupFrecuency INT NULL, LogoFileName NVARCHAR(500) NULL, LogoFileData VARBINARY(MAX) NULL, IsProxy BIT NULL, ProxyServer NVARCHAR(100) NULL, ProxyPort INT NULL, ProxyDomain NVARCHAR(100) NULL, ProxyLogin NVARCHAR(50) NULL, ProxyPass NVARCHAR(256) NULL, OptionTypeId INT NULL, IsTraining BIT NULL, LastProductionProjectId INT NULL, UserName NVARCHAR(50) NULL)")
            script.AppendLine(AddColumnScript("Configuration", "LogoFileName", "NVARCHAR(500) NULL"))
            script.AppendLine(AddColumnScript("Configuration", "LogoFileData", "VARBINARY(MAX) NULL"))
            Return script.ToString
        End Function

        ''' <summary>
        ''' Pass database: the users' table with the code of each user's corporate group
        ''' (GRUPO_USUARIO, as in the corporate tbl_USUARIO).
        ''' </summary>
        Public Shared Function AddCorpInfoColumn() As String
            Dim script As New StringBuilder
            script.AppendLine("IF OBJECT_ID('tbl_USUARIO') IS NULL CREATE TABLE tbl_USUARIO (ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY, INICIALES NVARCHAR(20) NULL, LOGIN NVARCHAR(50) NULL, NOMBRE NVARCHAR(100) NULL, PASSWORD NVARCHAR(256) NULL, CODIGO NVARCHAR(20) NULL, EMAIL NVARCHAR(100) NULL, DIAS NVARCHAR(20) NULL, DIA_INICIAL SMALLINT NULL, DIA_FINAL SMALLINT NULL, HORA_INICIAL DATETIME2 NULL, HORA_FINAL DATETIME2 NULL, NIVEL INT NULL, ID_JEFE INT NULL, ID_PUESTO INT NULL, USA_CORREO INT NULL)")
            script.AppendLine(AddColumnScript("tbl_USUARIO", "GRUPO_USUARIO", "NVARCHAR(50) NULL"))
            Return script.ToString
        End Function

    End Class
End Namespace
