' Creates project databases on SQL Server, brings their schemas up to date with fixed SQL, and
' maps rows of the Proyecto table to CLS_ProjectInfo objects. Database creation takes three steps
' in order: CREATE DATABASE on a server-level connection, a retry loop until the new database
' accepts a connection, then an optional script run on a connection scoped to that database. Each
' verification routine has a four-argument overload that builds a connection string with
' SqlHelper.BuildSQLConnectionString and passes it to the connection-string overload. The
' connection-string overload runs statements taken from CLS_ProceduresDbDAL. Project reads and the
' version update use CONFIG_CORP.DbMinetraConnectionString rather than a caller-supplied
' connection.
Option Explicit On

Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects
Imports System.Text
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.InternalBooks
Imports System.IO
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.DataAccess.QueryModel
Imports LORVAVEX.PROCNASA.Components
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Namespace CHK_NET.DataLayer
''' <summary>
''' Holds no fields, so calls share no state; each method builds its own connections or connection
''' strings from its arguments or from CONFIG_CORP.
''' </summary>
Public Class CLS_Project
    ''' <summary>
    ''' Returns True only when creation, the connection probe and the optional script all succeed.
    ''' Any exception is shown in a message box and not rethrown, so the function returns False, the
    ''' Boolean default, because its name is never assigned on that path. An empty UserName selects
    ''' integrated security, and Password is then ignored.
    ''' </summary>
    Public Function CreateProjectDatabase(Server As String, _
                                        Database As String, _
                                        UserName As String, _
                                        Password As String, _
                                        ByVal InitialScript As String) As Boolean
        ' Without a Database key, this connection lands in the login's default database, so CREATE
        ' DATABASE can run before the target exists.
        Dim creationConnection As New SqlClient.SqlConnection
        Dim adminCommand As SqlClient.SqlCommand
        Dim connection As New SqlClient.SqlConnection
        ' Despite its name, this is a SqlConnection used only to test whether the new database
        ' accepts logins; the script runs on connection instead.
        Dim connectionString As New SqlClient.SqlConnection
        If UserName <> String.Empty Then
            creationConnection.ConnectionString = String.Format("Server={0};UID={1};PWD={2};", Server, UserName, Password)
            connection.ConnectionString = String.Format("Server={0};UID={1};PWD={2};Database={3};MultipleActiveResultSets=True", Server, UserName, Password, Database)
        Else
            creationConnection.ConnectionString = String.Format("Server={0};Integrated Security=True;", Server)
            connection.ConnectionString = String.Format("Database={0};Server={1};Integrated Security=True;MultipleActiveResultSets=True", Database, Server)
        End If
        'codigo para crear la estructura de base de datos
        Try
            adminCommand = New SqlClient.SqlCommand()
            adminCommand.Connection = creationConnection

            ' If this open fails, the outer Catch shows the error and nothing is created.
            adminCommand.Connection.Open()

            ' Single quotes are doubled in the name's literal and closing brackets in its bracketed
            ' identifier.
            adminCommand.CommandText = String.Format("If Not Exists(select * from sys.databases where name = '{0}') Create Database [{1}]", Replace(Database, "'", "''"), Replace(Database, "]", "]]"))
            ' The IF NOT EXISTS guard lets repeated calls for an existing database skip creation
            ' and go on to the probe and the script. For a name x'y]z, the literal becomes
            ' 'x''y]z' and the identifier becomes [x'y]]z].
            adminCommand.ExecuteNonQuery()
            adminCommand.Connection.Close()

            'if sql auth
            If UserName <> String.Empty Then
                connectionString.ConnectionString = String.Format("Server={0};UID={1};PWD={2};Database={3};MultipleActiveResultSets=True", Server, UserName, Password, Database)
            Else
                'if winauth
                connectionString.ConnectionString = String.Format("Database={0};Server={1};Integrated Security=True;MultipleActiveResultSets=True", Database, Server)
            End If

            ' A freshly created database may not accept logins at once, so opening is retried
            ' once a second, ten times at most; the last failure is then shown like any other.
            Dim attempts As Integer = 0
            While True
                Try
                    ' Only the success of Open matters, so the connection is closed again straight
                    ' away.
                    connectionString.Open()
                    connectionString.Close()
                    Exit While
                Catch ex As Exception
                    connectionString.Close()
                    attempts += 1
                    ' A bare Throw rethrows the original exception to the outer Catch. The tenth
                    ' failure throws after nine sleeps, so the loop waits about nine seconds plus
                    ' the connection timeouts.
                    If attempts = 10 Then Throw
                    Threading.Thread.Sleep(1000)
                Finally
                    ' Also runs on the Exit While path, where the connection is already closed, so
                    ' it only acts if an exception left the connection open.
                    If connectionString.State = ConnectionState.Open Then
                        connectionString.Close()
                    End If
                End Try
            End While

            connectionString.Close()

            ' With a null or empty script, the database is still created and probed, and the
            ' function returns True.
            If Not String.IsNullOrEmpty(InitialScript) Then

                ' The same command object is moved onto the database-scoped connection, so the
                ' script runs inside the new database rather than the login's default one.
                adminCommand.Connection = connection

                adminCommand.Connection.Open()
                adminCommand.CommandText = InitialScript
                ' The whole script is sent as one batch. GO separators are a convention of client
                ' tools and are not processed by SqlClient, so the script must be valid as a
                ' single batch.
                adminCommand.ExecuteNonQuery()
                adminCommand.Connection.Close()
            End If
            ' Assigning to the function name sets the return value; execution still passes through
            ' Finally.
            CreateProjectDatabase = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Procemplus", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' Closes whichever connection a failure part-way through left open; the probe
            ' connection is closed by the loop itself.
            If creationConnection.State = ConnectionState.Open Then
                creationConnection.Close()
            End If
            If connection.State = ConnectionState.Open Then
                connection.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Follows the same three steps as CreateProjectDatabase, but always uses integrated security
    ''' and takes no credentials. It likewise reports errors in a message box and returns False
    ''' instead of throwing.
    ''' </summary>
    Public Function CreateProjectDatabaseWithWindowsAuth(Server As String, _
                                            Database As String, _
                                            ByVal InitialScript As String) As Boolean
        Dim creationConnection As New SqlClient.SqlConnection
        Dim adminCommand As SqlClient.SqlCommand
        Dim connection As New SqlClient.SqlConnection
        Dim connectionString As New SqlClient.SqlConnection
        ' Server-level connection with no Database key, as needed for CREATE DATABASE.
        creationConnection.ConnectionString = String.Format("Server={0};Integrated Security=True;", Server)
        connection.ConnectionString = String.Format("Database={0};Server={1};Integrated Security=True;MultipleActiveResultSets=True", Database, Server)
        'codigo para crear la estructura de base de datos
        Try
            adminCommand = New SqlClient.SqlCommand()
            adminCommand.Connection = creationConnection

            adminCommand.Connection.Open()

            ' Quotes the name the same way as CreateProjectDatabase, so both methods accept
            ' identical names.
            adminCommand.CommandText = String.Format("If Not Exists(select * from sys.databases where name = '{0}') Create Database [{1}]", Replace(Database, "'", "''"), Replace(Database, "]", "]]"))
            adminCommand.ExecuteNonQuery()
            adminCommand.Connection.Close()

            'if winauth
            connectionString.ConnectionString = String.Format("Database={0};Server={1};Integrated Security=True;MultipleActiveResultSets=True", Database, Server)

            Dim attempts As Integer = 0
            ' Same retry budget as CreateProjectDatabase: ten opens at most, one second apart.
            While True
                Try
                    connectionString.Open()
                    connectionString.Close()
                    Exit While
                Catch ex As Exception
                    connectionString.Close()
                    attempts += 1
                    If attempts = 10 Then Throw
                    Threading.Thread.Sleep(1000)
                Finally
                    If connectionString.State = ConnectionState.Open Then
                        connectionString.Close()
                    End If
                End Try
            End While

            connectionString.Close()

            ' The script runs only after the probe has opened the database at least once.
            If Not String.IsNullOrEmpty(InitialScript) Then

                adminCommand.Connection = connection

                adminCommand.Connection.Open()
                adminCommand.CommandText = InitialScript
                adminCommand.ExecuteNonQuery()
                adminCommand.Connection.Close()
            End If
            ' Reached only when every step above succeeded.
            CreateProjectDatabaseWithWindowsAuth = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Procemplus", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            If creationConnection.State = ConnectionState.Open Then
                creationConnection.Close()
            End If
            If connection.State = ConnectionState.Open Then
                connection.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' The arguments are passed to BuildSQLConnectionString in the order Server, UserName,
    ''' Password, Database, which differs from this method's parameter order. Errors are wrapped
    ''' twice: an inner failure x reaches the caller as "FATAL ERROR.. FATAL ERROR.. x", and both
    ''' levels write their own line to the console.
    ''' </summary>
    Public Function EbookVerificationScript(Server As String, _
                                        Database As String, _
                                        UserName As String, _
                                        Password As String) As Boolean
        Try
            Call EbookVerificationScript(SqlHelper.BuildSQLConnectionString( _
                                                        Server, _
                                                        UserName, _
                                                        Password, _
                                                        Database))
            EbookVerificationScript = True
        Catch ex As Exception
            Dim msg As String = String.Format("FATAL ERROR.. {0}", ex.Message)
            System.Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    ''' <summary>
    ''' Runs six statements in a fixed order, each through the three-argument ExecuteNonQuery with
    ''' 999. No transaction spans them in this method, so when one fails, the earlier ones stay
    ''' applied and the later ones are skipped. The wrapped exception keeps only the original
    ''' message.
    ''' </summary>
    Public Function EbookVerificationScript(ConnectionString As String) As Boolean
        Try
            ' The table-schema update runs first, ahead of the version update and the module
            ' additions; keep any new step after it unless it must precede the schema change.
            SQLDisconectedSchema.ExecuteNonQuery(CLS_ProceduresDbDAL.UpdateTableShema, ConnectionString, 999)

            SQLDisconectedSchema.ExecuteNonQuery(CLS_ProceduresDbDAL.UpdateVersion, ConnectionString, 999)

            SQLDisconectedSchema.ExecuteNonQuery(CLS_ProceduresDbDAL.AddModule, ConnectionString, 999)

            SQLDisconectedSchema.ExecuteNonQuery(CLS_ProceduresDbDAL.AddModuleConfig, ConnectionString, 999)

            SQLDisconectedSchema.ExecuteNonQuery(CLS_ProceduresDbDAL.AddModuleSQL, ConnectionString, 999)

            SQLDisconectedSchema.ExecuteNonQuery(CLS_ProceduresDbDAL.AddModuleBook, ConnectionString, 999)

            EbookVerificationScript = True
        Catch ex As Exception
            Dim msg As String = String.Format("FATAL ERROR.. {0}", ex.Message)
            System.Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other four-argument overloads, this one has no Try block, so exceptions from the
    ''' inner call reach the caller unwrapped.
    ''' </summary>
    Public Function FinaleBookVerificationStruct(Server As String, _
                                             Database As String, _
                                             UserName As String, _
                                             Password As String) As Boolean


        Return FinaleBookVerificationStruct(SqlHelper.BuildSQLConnectionString( _
                                                                                 Server, _
                                                                             UserName, _
                                                                             Password, _
                                                                             Database))

    End Function
    ''' <summary>
    ''' Runs only UpdateTableShema, the first step of EbookVerificationScript, using the
    ''' two-argument ExecuteNonQuery. It either returns True or lets the exception propagate.
    ''' </summary>
    Public Function FinaleBookVerificationStruct(Connectionstring As String) As Boolean

        Dim sqlUpdatetableshema As String = CLS_ProceduresDbDAL.UpdateTableShema

        SQLDisconectedSchema.ExecuteNonQuery(sqlUpdatetableshema, Connectionstring)

        Return True

    End Function

    Public Function WelraviaVerificationScript(Server As String, _
                                         Database As String, _
                                         UserName As String, _
                                         Password As String) As Boolean
        Try
            Call WelraviaVerificationScript(SqlHelper.BuildSQLConnectionString( _
                                                        Server, _
                                                        UserName, _
                                                        Password, _
                                                        Database))
            WelraviaVerificationScript = True
        Catch ex As Exception
            Dim msg As String = String.Format("FATAL ERROR.. {0}", ex.Message)
            System.Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    ''' <summary>
    ''' Updates configuration with SP_UPDATECONFIG99, passing 99 as the third argument. Then, if a
    ''' logo file is present, it seeds the logo into two places, each only when that place has none
    ''' yet. Any failure is rethrown with the FATAL ERROR prefix.
    ''' </summary>
    Public Function WelraviaVerificationScript(ConnectionString As String) As Boolean
        Try
            SQLDisconectedSchema.ExecuteNonQuery(CLS_ProceduresDbDAL.SP_UPDATECONFIG99, ConnectionString, 99)

            ' The relative name resolves against the process's current directory. If the file is
            ' absent, both logo steps are skipped and the method still returns True.
            If File.Exists("logo_print.png") Then
                Dim config99Dal As New Welravia.DataLayer.CLS_CONFIG99
                config99Dal.ConnectionString = ConnectionString
                Dim logo_data() As Byte = config99Dal.GetLogoFileData()
                ' A logo already stored in configuration is never overwritten; only a null or
                ' zero-length one is replaced.
                If logo_data Is Nothing OrElse logo_data.Length <= 0 Then

                    Dim ConfigObj = config99Dal.GetConfig(String.Empty)
                    ' An Id of zero or less is treated as no configuration row, and then nothing
                    ' is updated.
                    If ConfigObj IsNot Nothing AndAlso ConfigObj.Id > 0 Then
                        ConfigObj.LogoFileData = CLS_FileAccess.GetFileAsByteArray("logo_print.png")
                        config99Dal.Update(ConfigObj)
                    End If
                End If
                ' The second destination is the file-attachment store keyed by
                ' Constraints.LogoFileProgramSec and IdSec 1. This step depends on CONFIG having a
                ' non-empty SystemConnectionString. The repository is not given this method's
                ' ConnectionString, unlike config99Dal above.
                If CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                    Dim fileAttachRepository As New CLS_FileAttach
                    Dim attach1 As CLS_FileAttachInfo = fileAttachRepository.GetFileAttach(Constraints.LogoFileProgramSec, 1, False)
                    ' A returned record with Id of zero or less counts as missing; it is filled in
                    ' and inserted rather than updated.
                    If attach1 Is Nothing OrElse attach1.Id <= 0 Then
                        If attach1 Is Nothing Then attach1 = New CLS_FileAttachInfo
                        attach1.AttachDate = Now
                        attach1.ContentType = "image/png"
                        attach1.FileData = CLS_FileAccess.GetFileAsByteArray("logo_print.png")
                        attach1.FileName = "logo_print.png"
                        ' The size is taken from the bytes just read, so FileSize always matches
                        ' FileData.
                        attach1.FileSize = attach1.FileData.Length
                        attach1.IdSec = 1
                        attach1.ProgramSec = Constraints.LogoFileProgramSec
                        fileAttachRepository.Insert(attach1)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            Dim msg As String = String.Format("FATAL ERROR.. {0}", ex.Message)
            System.Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function
    ''' <summary>
    ''' Builds the connection string and delegates, wrapping any error a second time as the other
    ''' four-argument overloads do.
    ''' </summary>
    Public Function PassVerificationScript(Server As String, _
                                       Database As String, _
                                       UserName As String, _
                                       Password As String) As Boolean
        Try
            Call PassVerificationScript(SqlHelper.BuildSQLConnectionString( _
                                                        Server, _
                                                        UserName, _
                                                        Password, _
                                                        Database))
            PassVerificationScript = True
        Catch ex As Exception
            Dim msg As String = String.Format("FATAL ERROR.. {0}", ex.Message)
            System.Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Applies the single AddCorpInfoColumn statement through the two-argument ExecuteNonQuery.
    ''' </summary>
    Public Function PassVerificationScript(ConnectionString As String) As Boolean
        Try
            SQLDisconectedSchema.ExecuteNonQuery(CLS_ProceduresDbDAL.AddCorpInfoColumn, ConnectionString)

            Return True
        Catch ex As Exception
            Dim msg As String = String.Format("FATAL ERROR.. {0}", ex.Message)
            System.Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try
    End Function

    ''' <summary>
    ''' Copies all 24 Proyecto columns as stored, with no decryption; GetEntityObjectDecrypt reads
    ''' the same columns and must be kept in step with it. A DBNull or a missing column raises an
    ''' exception that is replaced by a generic message, so the failing column name is lost.
    ''' </summary>
    Public Function GetEntityObject(row As DataRow) As CLS_ProjectInfo
        Dim myproject As New CLS_ProjectInfo
        Try

            myproject.Id = CType(row("Proy_Id"), Integer)
            myproject.ConfigurationName = CType(row("Proy_NombreConfig"), String)
            myproject.ProjectKey = CType(row("Proy_Key"), String)
            myproject.CreationDate = CType(row("Proy_FechaCreacion"), Date)
            myproject.EbookDatabase = CType(row("Proy_eBookDatabase"), String)
            myproject.EbookPassword = CType(row("Proy_eBookPassword"), String)
            myproject.EbookServer = CType(row("Proy_eBookServer"), String)
            myproject.EbookUser = CType(row("Proy_eBookUser"), String)
            myproject.PasswordDatabase = CType(row("Proy_PasswordDatabase"), String)
            myproject.PasswordPassword = CType(row("Proy_PasswordPassword"), String)
            myproject.PasswordServer = CType(row("Proy_PasswordServer"), String)
            myproject.PasswordUser = CType(row("Proy_PasswordUser"), String)
            myproject.WelraviaDatabase = CType(row("Proy_WelraviaDatabase"), String)
            myproject.WelraviaPassword = CType(row("Proy_WelraviaPassword"), String)
            myproject.WelraviaServer = CType(row("Proy_WelraviaServer"), String)
            myproject.WelraviaUser = CType(row("Proy_WelraviaUser"), String)
            myproject.RalriRabase = CType(row("Proy_RalriRabase"), String)
            myproject.MinetraPassword = CType(row("Proy_MinetraPassword"), String)
            myproject.MinetraServer = CType(row("Proy_MinetraServer"), String)
            myproject.MinetraUser = CType(row("Proy_MinetraUser"), String)
            myproject.LicenseSerial = CType(row("Proy_LicenseSerial"), String)
            myproject.LicenseObjectId = CType(row("Proy_LicenseObjectId"), String)
            myproject.Exe_Version = CType(row("Proy_Version"), String)
            myproject.Consecutivo = CType(row("Proy_Consecutivo"), Integer)
            Return myproject
        Catch ex As Exception
            Throw New Exception("FATAL ERROR: Error al obtener los datos del proyecto.")
        End Try
    End Function

    ''' <summary>
    ''' Only single quotes in Version need doubling, because ProjectId is an Integer and formats as
    ''' digits. For example, version 1.0'b becomes SET Proy_Version ='1.0''b'.
    ''' </summary>
    Public Function UpdateVersion(ProjectId As Integer, Version As String) As Integer
        Try
            Dim sql As New StringBuilder("UPDATE Proyecto ")
            sql.AppendFormat(" SET Proy_Version ='{0}' ", Replace(Version, "'", "''"))
            sql.AppendFormat(" WHERE Proy_Id ={0} ", ProjectId)
            ' Always writes to the database named by CONFIG_CORP.DbMinetraConnectionString,
            ' whatever connection other methods used.
            Return SqlHelper.ExecuteScalar(sql.ToString, CONFIG_CORP.DbMinetraConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("FATAL ERROR.. {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when the query yields no table or no rows. Each row
    ''' goes through GetEntityObjectDecrypt, so one bad row makes the whole call throw and no
    ''' partial list is returned.
    ''' </summary>
    Public Function GetProjects(SerialKey As String) As List(Of CLS_ProjectInfo)
        Try
            Dim lstProjects As New List(Of CLS_ProjectInfo)
            Dim dtProjects As DataTable = Nothing
            Dim sql As New StringBuilder
            ' The column name is inserted as format argument {0} without quoting; only the serial
            ' value is escaped.
            sql.AppendFormat("select * from Proyecto where {0}='{1}'", "Proy_LicenseSerial", Replace(SerialKey, "'", "''"))
            dtProjects = SqlHelper.ExecuteDatatable(sql.ToString, CONFIG_CORP.DbMinetraConnectionString)
            If dtProjects IsNot Nothing Then
                If dtProjects.Rows.Count > 0 Then
                    For Each row As DataRow In dtProjects.Rows
                        lstProjects.Add(GetEntityObjectDecrypt(row))
                    Next
                End If
            End If
            Return lstProjects
        Catch ex As Exception
            Throw New Exception(String.Format("FATAL ERROR.. {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same mapping as GetEntityObject, except that the sixteen server, database, user and password
    ''' columns pass through CLS_AES.Decrypt. Id, configuration name, key, creation date, license
    ''' fields, version and Consecutivo are read as stored. A Decrypt failure is also hidden behind
    ''' the generic message.
    ''' </summary>
    Public Function GetEntityObjectDecrypt(row As DataRow) As CLS_ProjectInfo
        Dim myproject As New CLS_ProjectInfo
        Try

            myproject.Id = CType(row("Proy_Id"), Integer)
            myproject.ConfigurationName = CType(row("Proy_NombreConfig"), String)
            myproject.ProjectKey = CType(row("Proy_Key"), String)
            myproject.CreationDate = CType(row("Proy_FechaCreacion"), Date)
            myproject.EbookDatabase = CLS_AES.Decrypt(CType(row("Proy_eBookDatabase"), String))
            myproject.EbookPassword = CLS_AES.Decrypt(CType(row("Proy_eBookPassword"), String))
            myproject.EbookServer = CLS_AES.Decrypt(CType(row("Proy_eBookServer"), String))
            myproject.EbookUser = CLS_AES.Decrypt(CType(row("Proy_eBookUser"), String))
            myproject.PasswordDatabase = CLS_AES.Decrypt(CType(row("Proy_PasswordDatabase"), String))
            myproject.PasswordPassword = CLS_AES.Decrypt(CType(row("Proy_PasswordPassword"), String))
            myproject.PasswordServer = CLS_AES.Decrypt(CType(row("Proy_PasswordServer"), String))
            myproject.PasswordUser = CLS_AES.Decrypt(CType(row("Proy_PasswordUser"), String))
            myproject.WelraviaDatabase = CLS_AES.Decrypt(CType(row("Proy_WelraviaDatabase"), String))
            myproject.WelraviaPassword = CLS_AES.Decrypt(CType(row("Proy_WelraviaPassword"), String))
            myproject.WelraviaServer = CLS_AES.Decrypt(CType(row("Proy_WelraviaServer"), String))
            myproject.WelraviaUser = CLS_AES.Decrypt(CType(row("Proy_WelraviaUser"), String))
            myproject.RalriRabase = CLS_AES.Decrypt(CType(row("Proy_RalriRabase"), String))
            myproject.MinetraPassword = CLS_AES.Decrypt(CType(row("Proy_MinetraPassword"), String))
            myproject.MinetraServer = CLS_AES.Decrypt(CType(row("Proy_MinetraServer"), String))
            myproject.MinetraUser = CLS_AES.Decrypt(CType(row("Proy_MinetraUser"), String))
            myproject.LicenseSerial = CType(row("Proy_LicenseSerial"), String)
            myproject.LicenseObjectId = CType(row("Proy_LicenseObjectId"), String)
            myproject.Exe_Version = CType(row("Proy_Version"), String)
            myproject.Consecutivo = CType(row("Proy_Consecutivo"), Integer)
            Return myproject
        Catch ex As Exception
            Throw New Exception("FATAL ERROR: Error al obtener los datos del proyecto.")
        End Try
    End Function

End Class
End Namespace
