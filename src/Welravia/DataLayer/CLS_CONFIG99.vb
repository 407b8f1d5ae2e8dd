' Reads and writes the Configuration table, which holds client, SMTP, backup, proxy, logo,
' training and option-type settings, converting rows into CLS_WelraviaConfigurationInfo objects
' and back. Read methods run a SELECT through PROCNASA.DataAccess.SqlHelper, take the first
' returned row and pass it to one of two DataRow mappers. The corporate variant reads a separate
' database and decrypts the stored passwords. Insert and Update build parameterised commands whose
' column lists grow by the optional Image and LogoFileData blobs. They join a shared connection
' and transaction from SqlHelper.GetCHKConnections when one is available, and otherwise open and
' close their own connection. The only instance state is the connection string, which every query
' except the corporate read uses, so it must be set before those methods are called.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.BusinessLayer

Namespace Welravia.DataLayer
Public Class CLS_CONFIG99

#Region " Constructores "

    ''' <summary>
    ''' The connection string is copied once from the global CONFIG when the object is built. If
    ''' CONFIG is Nothing at that moment, ConnectionString stays Nothing until a caller assigns it.
    ''' Later changes to CONFIG do not reach an existing instance.
    ''' </summary>
    Public Sub New()
        If PROCNASA.[GLOBAL].CONFIG IsNot Nothing Then
            _ConnectionString = PROCNASA.[GLOBAL].CONFIG.WelraviaConnectionString
        End If
    End Sub

#End Region

#Region " Propiedades "

    Private _ConnectionString As String
    ''' <summary>
    ''' The setter lets a caller point an instance at another database after construction,
    ''' overriding the value taken from the global CONFIG.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return _ConnectionString
        End Get
        Set(value As String)
            _ConnectionString = value
        End Set
    End Property

#End Region


#Region " Obtener Consulta "

    ''' <summary>
    ''' Obtener la informacion global de la configuracion
    ''' </summary>
    ''' <returns>Estructura de datos con información Configuraciòn</returns> 
    Public Function GetConfig() As EntityObjects.CLS_WelraviaConfigurationInfo
        Dim dt As DataTable
        Dim result As EntityObjects.CLS_WelraviaConfigurationInfo = Nothing
        Try
            ' There is no WHERE or ORDER BY, so every row of CONFIGURATION is fetched and only the
            ' first row the server returns is mapped. With several rows, the result depends on the
            ' server's row order.
            dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}", "CONFIGURATION"), ConnectionString)
            ' An empty table or a Nothing table leaves result as Nothing, and callers get that
            ' back rather than an exception.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Calls the DataRow overload, which throws its own wrapped exception if a column
                ' is missing. That exception is caught below, logged and rethrown.
                result = GetConfig(dt.Rows(0))
            End If
        Catch ex As Exception
            ' The failure is logged to the console, and then the same exception object is
            ' rethrown, so callers still see the original type and message.
            Console.WriteLine("Get" & ex.Message)
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Obtener la informacion global de la configuracion desde la base de datos corporativa
    ''' </summary>
    ''' <returns>Estructura de datos con información Configuraciòn</returns> 
    Public Function GetConfigDbMinetra() As EntityObjects.CLS_WelraviaConfigurationInfo
        Dim dt As DataTable
        Dim result As EntityObjects.CLS_WelraviaConfigurationInfo = Nothing
        Try
            ' Uses the corporate connection string from the global CONFIG_CORP rather than this
            ' instance's ConnectionString, so setting the property has no effect on this method.
            If PROCNASA.[GLOBAL].CONFIG_CORP IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(PROCNASA.[GLOBAL].CONFIG_CORP.DbMinetraConnectionString) Then
                dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0}", "CONFIGURATION"), PROCNASA.[GLOBAL].CONFIG_CORP.DbMinetraConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Goes to the corporate mapper, which reads fewer columns and decrypts the
                    ' passwords. An empty result table still yields Nothing.
                    result = GetConfigDbMinetra(dt.Rows(0))
                End If
            Else
                ' A missing or blank corporate connection string is treated as an error. The
                ' handler below catches it, logs it with the "Get DbMinetra" prefix and rethrows
                ' it, so this case never returns Nothing.
                Throw New Exception("The corporate database connection is not configured")
            End If
        Catch ex As Exception
            Console.WriteLine("Get DbMinetra: " & ex.Message)
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Obtener la informacion de Configuraciòn por el userName
    ''' </summary>
    ''' <param name="UserName">Identificador Minetra</param>
    Public Function GetConfig(UserName As String) As EntityObjects.CLS_WelraviaConfigurationInfo
        Dim dt As DataTable
        Dim result As EntityObjects.CLS_WelraviaConfigurationInfo = Nothing
        Try

            ' An empty or Nothing user name skips the filtered query and returns the unfiltered
            ' configuration instead.
            If String.IsNullOrEmpty(UserName) = False Then
                ' The user name is written into the SQL text with each single quote doubled. For
                ' example, O'Neil becomes WHERE UserName = 'O''Neil', which compares equal to the
                ' stored O'Neil.
                dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} = '{2}'", "CONFIGURATION", "UserName", UserName.Replace("'", "''")), ConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    result = GetConfig(dt.Rows(0))
                Else
                    ' When the user has no row, this falls back to the first row of the whole
                    ' table, so the result does not show whether the user had a row of their own.
                    ' It is Nothing only when the table is empty.
                    result = GetConfig()
                End If
            Else
                result = GetConfig()
            End If
        Catch ex As Exception
            Console.WriteLine("Get" & ex.Message)
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Obtiene una estructura de datos con la información de Configuraciòn de Welravia
    ''' </summary>
    ''' <param name="Row">Fila con la información</param>
    ''' <returns>Estructura informacion parametros configuracion</returns> 
    Public Function GetConfig(ByVal Row As DataRow) As EntityObjects.CLS_WelraviaConfigurationInfo
        ' Maps one Configuration row. Every column named below must exist in the row, because the
        ' DataRow indexer throws for an unknown column name. Any such failure is rethrown by the
        ' catch at the end with a mapping message.
        Dim result As EntityObjects.CLS_WelraviaConfigurationInfo = Nothing
        Try
            If (Not Row Is Nothing) Then

                Dim _Configuration As New EntityObjects.CLS_WelraviaConfigurationInfo()
                With _Configuration
                    ' Id is assigned only when it is not DBNull, so a null Id leaves the entity's
                    ' own default.
                    If (Not IsDBNull(Row("Id"))) Then
                        .Id = Row("Id")
                    End If
                    ' Text columns go through ToString, which turns DBNull into an empty string
                    ' before Trim, so null text columns come back as "" rather than Nothing. The
                    ' source column here is ClientNme, the same name that Insert and Update write
                    ' to.
                    .ClientName = Row("ClientNme").ToString().Trim()
                    .ClientAddress = Row("ClientAddress").ToString().Trim()
                    .RazonSocial = Row("RazonSocial").ToString().Trim()

                    ' ImageName is assigned only when its trimmed text is non-empty, so a blank
                    ' value keeps the entity's default instead of becoming an empty string.
                    ' LogoFileName below follows the same rule.
                    If Row("ImageName").ToString().Trim() <> String.Empty Then
                        .ImageName = Row("ImageName").ToString().Trim()
                    End If

                    .SmtpServer = (Row("SmtpServer").ToString().Trim())
                    ' IIf evaluates both arguments, which does no harm here because reading a
                    ' DBNull cell does not throw. A null SmtpPort becomes 0.
                    .SmtpPort = IIf(Not IsDBNull(Row("SmtpPort")), Row("SmtpPort"), 0)
                    .SmtpLogin = Row("SmtpLogin").ToString().Trim()
                    .SmtpPass = Row("SmtpPass").ToString().Trim()
                    ' SmtpSSL is True only when the bit column is set. AndAlso skips the
                    ' comparison for DBNull, which would otherwise fail.
                    .SmtpSSL = (Not IsDBNull(Row("SmtpSSL")) AndAlso Row("SmtpSSL") = True)
                    .AdministratorEmail = Row("AdministratorEmail").ToString().Trim()
                    ' BackupNotification is an integer column, unlike the bit columns. Only the
                    ' value 1 counts as True, so 0, 2 and DBNull all give False. Insert and Update
                    ' write it back as 1 or 0.
                    .BackupNotification = (Not IsDBNull(Row("BackupNotification"))) AndAlso (Row("BackupNotification") = 1)
                    ' The column BackDayNotification feeds the BackupNotificationDays property,
                    ' and DBNull gives 0.
                    .BackupNotificationDays = IIf(Not IsDBNull(Row("BackDayNotification")), Row("BackDayNotification"), 0)
                    .BackupDirectory = Row("BackupDirectory").ToString().Trim()
                    ' BackupFrecuency is read here as trimmed text, while Insert and Update send
                    ' it as an Int parameter.
                    .BackupFrecuency = Row("BackupFrecuency").ToString().Trim()

                    If Row("LogoFileName").ToString().Trim() <> String.Empty Then
                        .LogoFileName = Row("LogoFileName").ToString().Trim()
                    End If

                    .IsProxy = (Not IsDBNull(Row("IsProxy"))) AndAlso (Row("IsProxy") = True)
                    .ProxyServer = Row("ProxyServer").ToString().Trim()
                    ' A null ProxyPort defaults to 80 rather than to 0 as SmtpPort does. For
                    ' example, DBNull gives 80 and 3128 stays 3128.
                    .ProxyPort = IIf(Not IsDBNull(Row("ProxyPort")), Row("ProxyPort"), 80)
                    .ProxyDomain = Row("ProxyDomain").ToString().Trim()
                    .ProxyLogin = Row("ProxyLogin").ToString().Trim()
                    .ProxyPass = Row("ProxyPass").ToString().Trim()
                    ' OptionTypeId is read here as text. Insert and Update send it as an Int
                    ' parameter, and GetOptionType reads the same column as an Integer.
                    .OptionTypeId = Row("OptionTypeId").ToString().Trim()

                    ' Training mode is on only when the bit column is set. UpdateTrainingProject
                    ' writes 0 to turn it off.
                    .IsTraining = (Not IsDBNull(Row("IsTraining"))) AndAlso (Row("IsTraining") = True)
                    ' LastProductionProjectId keeps the entity default when the column is null.
                    ' UpdateTrainingProject is what fills this column in.
                    If Not IsDBNull(Row("LastProductionProjectId")) Then
                        .LastProductionProjectId = Row("LastProductionProjectId")
                    End If
                    ' UserName is the column that GetConfig(UserName) filters on.
                    .UserName = Row("UserName").ToString().Trim()
                End With
                result = _Configuration
                Return result
            Else
                ' A Nothing row throws here, and the catch below wraps it. The caller then sees
                ' "It was not possible to map the configuration" with this row message as the
                ' detail.
                Throw New Exception("Error mapeando los datos de Empresa")
            End If
        Catch ex As Exception
            ' Every failure, including missing columns and invalid casts, is rethrown as a plain
            ' Exception that keeps only the original message text. The original exception type and
            ' the inner exception are not attached.
            Dim Message As String = String.Format("It was not possible to map the configuration. Error detail: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
    End Function

    ''' <summary>
    ''' Obtiene una estructura de datos con la información de Configuraciòn de Welravia
    ''' </summary>
    ''' <param name="Row">Fila con la información</param>
    ''' <returns>Estructura informacion parametros configuracion</returns> 
    Public Function GetConfigDbMinetra(ByVal Row As DataRow) As EntityObjects.CLS_WelraviaConfigurationInfo
        ' Maps a corporate configuration row, which supplies only SMTP, administrator e-mail and
        ' proxy settings. The client, backup, logo, training, option type and user name fields are
        ' not read and keep the entity's defaults.
        Dim result As EntityObjects.CLS_WelraviaConfigurationInfo = Nothing
        Try
            If (Not Row Is Nothing) Then

                Dim _Configuration As New EntityObjects.CLS_WelraviaConfigurationInfo()
                With _Configuration
                    If (Not IsDBNull(Row("Id"))) Then
                        .Id = Row("Id")
                    End If
                    .SmtpServer = (Row("SmtpServer").ToString().Trim())
                    .SmtpPort = IIf(Not IsDBNull(Row("SmtpPort")), Row("SmtpPort"), 0)
                    .SmtpLogin = Row("SmtpLogin").ToString().Trim()
                    ' SmtpPass is stored encrypted in the corporate database and is decrypted with
                    ' CLS_Encryption.AES256_Decrypt. A null or blank value skips decryption and
                    ' leaves the property unset. Any exception from decryption is wrapped by the
                    ' catch below.
                    If Not String.IsNullOrWhiteSpace(Row("SmtpPass").ToString()) Then
                        .SmtpPass = CLS_Encryption.AES256_Decrypt(Row("SmtpPass").ToString.Trim)
                    End If
                    .SmtpSSL = (Not IsDBNull(Row("SmtpSSL")) AndAlso Row("SmtpSSL") = True)
                    .AdministratorEmail = Row("AdministratorEmail").ToString().Trim()
                    .IsProxy = (Not IsDBNull(Row("IsProxy"))) AndAlso (Row("IsProxy") = True)
                    .ProxyServer = Row("ProxyServer").ToString().Trim()
                    .ProxyPort = IIf(Not IsDBNull(Row("ProxyPort")), Row("ProxyPort"), 80)
                    .ProxyDomain = Row("ProxyDomain").ToString().Trim()
                    .ProxyLogin = Row("ProxyLogin").ToString().Trim()

                    ' ProxyPass follows the same rule as SmtpPass: it is decrypted only when
                    ' non-blank, and otherwise left unset.
                    If Not String.IsNullOrWhiteSpace(Row("ProxyPass").ToString()) Then
                        .ProxyPass = CLS_Encryption.AES256_Decrypt(Row("ProxyPass").ToString.Trim)
                    End If
                End With

                result = _Configuration
                Return result
            Else
                Throw New Exception("Error mapeando los datos de Empresa")
            End If
        Catch ex As Exception
            ' The message says "corporate configuration", so callers and the console log show
            ' which of the two mappers failed.
            Dim Message As String = String.Format("It was not possible to map the corporate configuration. Error detail: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
    End Function

#End Region



#Region " Insert "

    ''' <summary>
    ''' Ingresa un registro en la tabla de Configuracion del Cliente Welravia
    ''' </summary>
    ''' <param name="ConfigurationInfo">Estructura de datos con Información de la Empresa</param>
    ''' <returns>Valor Indica si se ingreso o no el registro</returns>
    Public Function Insert(ConfigurationInfo As EntityObjects.CLS_WelraviaConfigurationInfo) As Integer
        ' Inserts one row and returns the row count from ExecuteNonQuery, which is 1 for a
        ' successful single-row insert. Any failure is rethrown as a plain Exception carrying the
        ' insert message.
        Dim con As SqlConnection = Nothing
        Dim cmd As SqlCommand = Nothing
        ' chkConnection records whether the connection was borrowed from SqlHelper. The Finally
        ' block uses it to decide whether this method owns the connection and must close it.
        Dim chkConnection = False
        Dim Tupla As Tuple(Of SqlConnection, SqlTransaction)
        Try
            ' When SqlHelper supplies a shared connection for this connection string, the insert
            ' runs on that connection and inside its transaction. The row therefore commits or
            ' rolls back together with the rest of that transaction.
            If PROCNASA.DataAccess.SqlHelper.CHKConnections IsNot Nothing Then
                Tupla = PROCNASA.DataAccess.SqlHelper.GetCHKConnections(ConnectionString)
                If Tupla IsNot Nothing Then
                    con = Tupla.Item1
                    chkConnection = True
                End If
            End If
            ' When no shared connection is available, a private connection is opened. Because no
            ' transaction is set, the insert commits on its own.
            If con Is Nothing Then
                con = New SqlConnection(ConnectionString)
                con.Open()
            End If
            cmd = New SqlCommand()
            cmd.Connection = con
            ' A command on a connection that has a pending local transaction must be enlisted in
            ' that transaction, or SqlClient refuses to execute it.
            If Tupla IsNot Nothing Then cmd.Transaction = Tupla.Item2
            cmd.CommandType = CommandType.Text
            ' Placeholders {0} and {1} add the Image and LogoFileData columns, and {2} and {3} add
            ' their matching values, each only when the blob is not Nothing. The two lists must
            ' stay in the same order. For example, with an image and no logo, the columns gain ",
            ' [Image]" and the values gain ", @Image", and LogoFileData is left to the database
            ' default.
            cmd.CommandText = String.Format("INSERT INTO [Configuration] (ClientNme, ClientAddress, RazonSocial, ImageName
                                                                          {0}
                                                                          {1}
                                                                          , SmtpServer, SmtpPort, SmtpLogin, SmtpPass,
                                                                         AdministratorEmail, BackupNotification
                                                                         , BackDayNotification, BackupDirectory, BackupFrecuency
                                                                         , SmtpSSL, LogoFileName
                                                                         , IsProxy , ProxyServer , ProxyPort , ProxyDomain , ProxyLogin
                                                                         , ProxyPass , IsTraining , LastProductionProjectId , OptionTypeId, UserName)
                                                                     VALUES (@ClientNme, @ClientAddress, @RazonSocial, @ImageName
                                                                         {2}
                                                                         {3}
                                                                         , @SmtpServer, @SmtpPort, @SmtpLogin, @SmtpPass
                                                                         , @AdministratorEmail, @BackupNotification , @BackDayNotification
                                                                         , @BackupDirectory, @BackupFrecuency, @SmtpSSL, @LogoFileName
                                                                         , @IsProxy , @ProxyServer , @ProxyPort , @ProxyDomain , @ProxyLogin
                                                                         , @ProxyPass , @IsTraining , @LastProductionProjectId , @OptionTypeId, @UserName)",
                                                        IIf(ConfigurationInfo.Image IsNot Nothing, ", [Image]", String.Empty),
                                                        IIf(ConfigurationInfo.LogoFileData IsNot Nothing, ", [LogoFileData]", String.Empty),
                                                        IIf(ConfigurationInfo.Image IsNot Nothing, ", @Image", String.Empty),
                                                        IIf(ConfigurationInfo.LogoFileData IsNot Nothing, ", @LogoFileData", String.Empty))

            ' Parameters are declared first and given values afterwards by name. Each optional
            ' blob parameter must be added under the same condition as its placeholder, because a
            ' parameter named in the SQL but not supplied makes the command fail.
            cmd.Parameters.Add(New SqlParameter("@ClientNme", SqlDbType.NVarChar, 150, "ClientNme"))
            cmd.Parameters.Add(New SqlParameter("@ClientAddress", SqlDbType.NVarChar, 150, "ClientAddress"))
            cmd.Parameters.Add(New SqlParameter("@RazonSocial", SqlDbType.NVarChar, 150, "RazonSocial"))
            cmd.Parameters.Add(New SqlParameter("@ImageName", SqlDbType.NVarChar, 150, "ImageName"))
            If ConfigurationInfo.Image IsNot Nothing Then
                cmd.Parameters.Add(New SqlParameter("@Image", SqlDbType.VarBinary, Integer.MaxValue, "Image"))
            End If
            cmd.Parameters.Add(New SqlParameter("@SmtpServer", SqlDbType.NVarChar, 100, "SmtpServer"))
            cmd.Parameters.Add(New SqlParameter("@SmtpPort", SqlDbType.Int, 100, "SmtpPort"))
            cmd.Parameters.Add(New SqlParameter("@SmtpLogin", SqlDbType.NVarChar, 50, "SmtpLogin"))
            cmd.Parameters.Add(New SqlParameter("@SmtpPass", SqlDbType.NVarChar, 50, "SmtpPass"))
            cmd.Parameters.Add(New SqlParameter("@AdministratorEmail", SqlDbType.NVarChar, 300, "AdministratorEmail"))
            cmd.Parameters.Add(New SqlParameter("@BackupNotification", SqlDbType.Int, 100, "BackupNotification"))
            cmd.Parameters.Add(New SqlParameter("@BackDayNotification", SqlDbType.Int, 100, "BackDayNotification"))
            cmd.Parameters.Add(New SqlParameter("@BackupDirectory", SqlDbType.NVarChar, 100, "BackupDirectory"))
            cmd.Parameters.Add(New SqlParameter("@BackupFrecuency", SqlDbType.Int, 100, "BackupFrecuency"))
            cmd.Parameters.Add(New SqlParameter("@SmtpSSL", SqlDbType.Bit, 100, "SmtpSSL"))
            cmd.Parameters.Add(New SqlParameter(String.Format("@{0}", "LogoFileName"), SqlDbType.NVarChar, 500, "LogoFileName"))
            If ConfigurationInfo.LogoFileData IsNot Nothing Then
                cmd.Parameters.Add(New SqlParameter(String.Format("@{0}", "LogoFileData"), SqlDbType.VarBinary, Integer.MaxValue, "LogoFileData"))
            End If
            cmd.Parameters.Add(New SqlParameter("@IsProxy", SqlDbType.Bit, 100, "IsProxy"))
            cmd.Parameters.Add(New SqlParameter("@ProxyServer", SqlDbType.NVarChar, 100, "ProxyServer"))
            cmd.Parameters.Add(New SqlParameter("@ProxyPort", SqlDbType.Int, 100, "ProxyPort"))
            cmd.Parameters.Add(New SqlParameter("@ProxyDomain", SqlDbType.NVarChar, 100, "ProxyDomain"))
            cmd.Parameters.Add(New SqlParameter("@ProxyLogin", SqlDbType.NVarChar, 50, "ProxyLogin"))
            cmd.Parameters.Add(New SqlParameter("@ProxyPass", SqlDbType.NVarChar, 50, "ProxyPass"))
            cmd.Parameters.Add(New SqlParameter("@IsTraining", SqlDbType.Bit, 100, "IsTraining"))
            cmd.Parameters.Add(New SqlParameter("@LastProductionProjectId", SqlDbType.Int, 100, "LastProductionProjectId"))
            cmd.Parameters.Add(New SqlParameter("@OptionTypeId", SqlDbType.Int, 100, "OptionTypeId"))
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar, 50, "UserName"))

            ' Values are copied straight from the entity. A parameter whose Value is Nothing
            ' counts as not supplied, so every property bound here must be non-Nothing for the
            ' insert to run.
            cmd.Parameters("@ClientNme").Value = ConfigurationInfo.ClientName
            cmd.Parameters("@ClientAddress").Value = ConfigurationInfo.ClientAddress
            cmd.Parameters("@RazonSocial").Value = ConfigurationInfo.RazonSocial
            cmd.Parameters("@ImageName").Value = ConfigurationInfo.ImageName
            If ConfigurationInfo.Image IsNot Nothing Then
                cmd.Parameters("@Image").Value = ConfigurationInfo.Image
            End If
            cmd.Parameters("@SmtpServer").Value = ConfigurationInfo.SmtpServer
            cmd.Parameters("@SmtpPort").Value = ConfigurationInfo.SmtpPort
            cmd.Parameters("@SmtpLogin").Value = ConfigurationInfo.SmtpLogin
            cmd.Parameters("@SmtpPass").Value = ConfigurationInfo.SmtpPass
            cmd.Parameters("@AdministratorEmail").Value = ConfigurationInfo.AdministratorEmail
            ' The Boolean is stored as 1 or 0, which matches how GetConfig reads it back with = 1.
            cmd.Parameters("@BackupNotification").Value = IIf(ConfigurationInfo.BackupNotification, 1, 0)
            cmd.Parameters("@BackDayNotification").Value = ConfigurationInfo.BackupNotificationDays
            cmd.Parameters("@BackupDirectory").Value = ConfigurationInfo.BackupDirectory
            cmd.Parameters("@BackupFrecuency").Value = ConfigurationInfo.BackupFrecuency
            cmd.Parameters("@SmtpSSL").Value = ConfigurationInfo.SmtpSSL
            cmd.Parameters("@IsProxy").Value = ConfigurationInfo.IsProxy
            cmd.Parameters("@ProxyServer").Value = ConfigurationInfo.ProxyServer
            cmd.Parameters("@ProxyPort").Value = ConfigurationInfo.ProxyPort
            cmd.Parameters("@ProxyDomain").Value = ConfigurationInfo.ProxyDomain
            cmd.Parameters("@ProxyLogin").Value = ConfigurationInfo.ProxyLogin
            cmd.Parameters("@ProxyPass").Value = ConfigurationInfo.ProxyPass
            cmd.Parameters("@IsTraining").Value = ConfigurationInfo.IsTraining
            cmd.Parameters("@LastProductionProjectId").Value = ConfigurationInfo.LastProductionProjectId
            cmd.Parameters("@OptionTypeId").Value = ConfigurationInfo.OptionTypeId
            cmd.Parameters("@UserName").Value = ConfigurationInfo.UserName

            ' LogoFileName is given its value after the others. The order does not matter, because
            ' SqlClient binds parameters by name.
            cmd.Parameters(String.Format("@{0}", "LogoFileName")).Value = ConfigurationInfo.LogoFileName
            If ConfigurationInfo.LogoFileData IsNot Nothing Then
                cmd.Parameters(String.Format("@{0}", "LogoFileData")).Value = ConfigurationInfo.LogoFileData
            End If
            Return cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception(String.Format("It was not possible to insert the configuration. Error detail: {0}", ex.Message))
        Finally
            ' A shared connection and its transaction are left open for their owner. Only a
            ' connection opened here is closed and disposed, together with the command.
            If Not chkConnection Then
                con.Close()
                cmd.Dispose()
                con.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates the row whose Id matches ConfigurationInfo.Id and returns the affected row count,
    ''' which is 0 when no row has that Id. Connection and transaction handling is the same as in
    ''' Insert.
    ''' </summary>
    Public Function Update(ConfigurationInfo As EntityObjects.CLS_WelraviaConfigurationInfo) As Integer
        Dim con As SqlConnection = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim chkConnection = False
        Dim Tupla As Tuple(Of SqlConnection, SqlTransaction)
        Try
            If PROCNASA.DataAccess.SqlHelper.CHKConnections IsNot Nothing Then
                Tupla = PROCNASA.DataAccess.SqlHelper.GetCHKConnections(ConnectionString)
                If Tupla IsNot Nothing Then
                    con = Tupla.Item1
                    chkConnection = True
                End If
            End If
            If con Is Nothing Then
                con = New SqlConnection(ConnectionString)
                con.Open()
            End If
            cmd = New SqlCommand()
            cmd.Connection = con
            If Tupla IsNot Nothing Then cmd.Transaction = Tupla.Item2
            cmd.CommandType = CommandType.Text
            ' Id is formatted into the WHERE clause as text rather than passed as a parameter; for
            ' example, Id 5 gives WHERE Id = 5. When Image or LogoFileData is Nothing, its SET
            ' clause is omitted, so the stored blob is kept rather than cleared. This method
            ' therefore cannot set a blob back to NULL.
            cmd.CommandText = String.Format("UPDATE [Configuration] SET ClientNme = @ClientNme, ClientAddress = @ClientAddress,
                                               RazonSocial = @RazonSocial, ImageName = @ImageName {0}
                                               , SmtpServer = @SmtpServer, SmtpPort = @SmtpPort,
                                               SmtpLogin = @SmtpLogin, SmtpPass = @SmtpPass,
                                               AdministratorEmail = @AdministratorEmail, BackupNotification = @BackupNotification,
                                               BackDayNotification = @BackDayNotification, BackupDirectory = @BackupDirectory,
                                               BackupFrecuency = @BackupFrecuency, 
                                               SmtpSSL = @SmtpSSL, LogoFileName = @LogoFileName {1}
                                               , IsProxy = @IsProxy, ProxyServer = @ProxyServer, 
                                               ProxyPort = @ProxyPort, ProxyDomain = @ProxyDomain,
                                               ProxyLogin = @ProxyLogin, ProxyPass = @ProxyPass,
                                               IsTraining = @IsTraining, LastProductionProjectId = @LastProductionProjectId, 
                                               OptionTypeId = @OptionTypeId, UserName = @UserName
                                               WHERE Id = {2}",
                                               IIf(ConfigurationInfo.Image IsNot Nothing, ", [Image] = @Image", String.Empty),
                                               IIf(ConfigurationInfo.LogoFileData IsNot Nothing, ", LogoFileData = @LogoFileData", String.Empty),
                                               ConfigurationInfo.Id)
            ' The parameters mirror Insert's. Each optional blob parameter is again added only
            ' under the same condition as its SET clause.
            cmd.Parameters.Add(New SqlParameter("@ClientNme", SqlDbType.NVarChar, 150, "ClientNme"))
            cmd.Parameters.Add(New SqlParameter("@ClientAddress", SqlDbType.NVarChar, 150, "ClientAddress"))
            cmd.Parameters.Add(New SqlParameter("@RazonSocial", SqlDbType.NVarChar, 150, "RazonSocial"))
            cmd.Parameters.Add(New SqlParameter("@ImageName", SqlDbType.NVarChar, 150, "ImageName"))
            If ConfigurationInfo.Image IsNot Nothing Then
                cmd.Parameters.Add(New SqlParameter("@Image", SqlDbType.VarBinary, Integer.MaxValue, "Image"))
            End If
            cmd.Parameters.Add(New SqlParameter("@SmtpServer", SqlDbType.NVarChar, 100, "SmtpServer"))
            cmd.Parameters.Add(New SqlParameter("@SmtpPort", SqlDbType.Int, 100, "SmtpPort"))
            cmd.Parameters.Add(New SqlParameter("@SmtpLogin", SqlDbType.NVarChar, 50, "SmtpLogin"))
            cmd.Parameters.Add(New SqlParameter("@SmtpPass", SqlDbType.NVarChar, 50, "SmtpPass"))
            cmd.Parameters.Add(New SqlParameter("@AdministratorEmail", SqlDbType.NVarChar, 300, "AdministratorEmail"))
            cmd.Parameters.Add(New SqlParameter("@BackupNotification", SqlDbType.Int, 100, "BackupNotification"))
            cmd.Parameters.Add(New SqlParameter("@BackDayNotification", SqlDbType.Int, 100, "BackDayNotification"))
            cmd.Parameters.Add(New SqlParameter("@BackupDirectory", SqlDbType.NVarChar, 100, "BackupDirectory"))
            cmd.Parameters.Add(New SqlParameter("@BackupFrecuency", SqlDbType.Int, 100, "BackupFrecuency"))
            cmd.Parameters.Add(New SqlParameter("@SmtpSSL", SqlDbType.Bit, 100, "SmtpSSL"))
            cmd.Parameters.Add(New SqlParameter(String.Format("@{0}", "LogoFileName"), SqlDbType.NVarChar, 500, "LogoFileName"))
            If ConfigurationInfo.LogoFileData IsNot Nothing Then
                cmd.Parameters.Add(New SqlParameter(String.Format("@{0}", "LogoFileData"), SqlDbType.VarBinary, Integer.MaxValue, "LogoFileData"))
            End If
            cmd.Parameters.Add(New SqlParameter("@IsProxy", SqlDbType.Bit, 100, "IsProxy"))
            cmd.Parameters.Add(New SqlParameter("@ProxyServer", SqlDbType.NVarChar, 100, "ProxyServer"))
            cmd.Parameters.Add(New SqlParameter("@ProxyPort", SqlDbType.Int, 100, "ProxyPort"))
            cmd.Parameters.Add(New SqlParameter("@ProxyDomain", SqlDbType.NVarChar, 100, "ProxyDomain"))
            cmd.Parameters.Add(New SqlParameter("@ProxyLogin", SqlDbType.NVarChar, 50, "ProxyLogin"))
            cmd.Parameters.Add(New SqlParameter("@ProxyPass", SqlDbType.NVarChar, 50, "ProxyPass"))
            cmd.Parameters.Add(New SqlParameter("@IsTraining", SqlDbType.Bit, 100, "IsTraining"))
            cmd.Parameters.Add(New SqlParameter("@LastProductionProjectId", SqlDbType.Int, 100, "LastProductionProjectId"))
            cmd.Parameters.Add(New SqlParameter("@OptionTypeId", SqlDbType.Int, 100, "OptionTypeId"))
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar, 50, "UserName"))

            cmd.Parameters("@ClientNme").Value = ConfigurationInfo.ClientName
            cmd.Parameters("@ClientAddress").Value = ConfigurationInfo.ClientAddress
            cmd.Parameters("@RazonSocial").Value = ConfigurationInfo.RazonSocial
            cmd.Parameters("@ImageName").Value = ConfigurationInfo.ImageName
            If ConfigurationInfo.Image IsNot Nothing Then
                cmd.Parameters("@Image").Value = ConfigurationInfo.Image
            End If
            cmd.Parameters("@SmtpServer").Value = ConfigurationInfo.SmtpServer
            cmd.Parameters("@SmtpPort").Value = ConfigurationInfo.SmtpPort
            cmd.Parameters("@SmtpLogin").Value = ConfigurationInfo.SmtpLogin
            cmd.Parameters("@SmtpPass").Value = ConfigurationInfo.SmtpPass
            cmd.Parameters("@AdministratorEmail").Value = ConfigurationInfo.AdministratorEmail
            ' This uses the same 1 or 0 encoding that GetConfig reads back with = 1.
            cmd.Parameters("@BackupNotification").Value = IIf(ConfigurationInfo.BackupNotification, 1, 0)
            cmd.Parameters("@BackDayNotification").Value = ConfigurationInfo.BackupNotificationDays
            cmd.Parameters("@BackupDirectory").Value = ConfigurationInfo.BackupDirectory
            cmd.Parameters("@BackupFrecuency").Value = ConfigurationInfo.BackupFrecuency
            cmd.Parameters("@SmtpSSL").Value = ConfigurationInfo.SmtpSSL
            cmd.Parameters("@IsProxy").Value = ConfigurationInfo.IsProxy
            cmd.Parameters("@ProxyServer").Value = ConfigurationInfo.ProxyServer
            cmd.Parameters("@ProxyPort").Value = ConfigurationInfo.ProxyPort
            cmd.Parameters("@ProxyDomain").Value = ConfigurationInfo.ProxyDomain
            cmd.Parameters("@ProxyLogin").Value = ConfigurationInfo.ProxyLogin
            cmd.Parameters("@ProxyPass").Value = ConfigurationInfo.ProxyPass
            cmd.Parameters("@IsTraining").Value = ConfigurationInfo.IsTraining
            cmd.Parameters("@LastProductionProjectId").Value = ConfigurationInfo.LastProductionProjectId
            cmd.Parameters("@OptionTypeId").Value = ConfigurationInfo.OptionTypeId
            cmd.Parameters("@UserName").Value = ConfigurationInfo.UserName

            cmd.Parameters(String.Format("@{0}", "LogoFileName")).Value = ConfigurationInfo.LogoFileName
            If ConfigurationInfo.LogoFileData IsNot Nothing Then
                cmd.Parameters(String.Format("@{0}", "LogoFileData")).Value = ConfigurationInfo.LogoFileData
            End If

            Return cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception(String.Format("It was not possible to update the configuration. Error detail: {0}", ex.Message))
        Finally
            ' As in Insert, only a connection this method opened is closed. A borrowed one stays
            ' open for its transaction.
            If Not chkConnection Then
                con.Close()
                cmd.Dispose()
                con.Dispose()
            End If
        End Try
    End Function

#End Region

#Region " Image Data "

    ''' <summary>
    ''' Obtiene una resultado la imagen principal del preceso de certificacion
    ''' </summary>
    ''' <returns>Imagen del proceso</returns> 
    Public Function GetImageData() As Byte()
        Dim dt As DataTable
        Dim result As Byte() = Nothing
        Try
            ' Reads only the Image column. When several rows exist, the first row returned is
            ' used.
            dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT [Image] FROM [Configuration]", ConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' A NULL image and an empty table both yield Nothing, so callers must handle a
                ' Nothing result.
                If Not IsDBNull(dt.Rows(0)("Image")) Then
                    ' The cell is cast straight to Byte(), which works because a varbinary value
                    ' comes back from the table as a byte array.
                    Dim Resutlktado As Byte() = dt.Rows(0)("Image")
                    result = Resutlktado
                End If
            End If
        Catch ex As Exception
            ' The failure is logged, and then the original exception object is rethrown unchanged.
            Console.WriteLine(String.Format("Get Data Image: {0}", ex.Message))
            Throw ex
        End Try
        Return result
    End Function

#End Region

#Region " Logo File "

    ''' <summary>
    ''' Obtiene una resultado el Logo de usuario para la impresion de los listados
    ''' </summary>
    ''' <returns>Logo</returns> 
    Public Function GetLogoFileData() As Byte()
        Dim dt As DataTable
        Dim result As Byte() = Nothing
        Try
            ' Follows the same pattern as GetImageData, applied to the LogoFileData column: first
            ' row, with Nothing for NULL or no rows.
            dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT [{0}] FROM [Configuration]", "LogoFileData"), ConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                If Not IsDBNull(dt.Rows(0)("LogoFileData")) Then
                    Dim Resutlktado As Byte() = dt.Rows(0)("LogoFileData")
                    result = Resutlktado
                End If
            End If
        Catch ex As Exception
            ' Unlike GetImageData, this wraps the failure in a new Exception that keeps only the
            ' original message.
            Dim Message As String = String.Format("Failed to obtain the image. Error detail: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
        Return result
    End Function

#End Region

#Region " Update Last Production "

    ''' <summary>
    ''' Ends training mode on every row of the table, since there is no WHERE clause. IsTraining
    ''' becomes 0, and the given project id is stored as LastProductionProjectId. The id is an
    ''' Integer, so it is formatted into the SQL as a bare number. True when a row changed.
    ''' </summary>
    Public Function UpdateTrainingProject(LastProductionProjectId As Integer) As Boolean

        Dim Query As String = "UPDATE [Configuration] SET IsTraining = 0, LastProductionProjectId = {0}"
        Dim SqlQuery As String = String.Format(Query, LastProductionProjectId)
        ' There is no Try here, so any database error reaches the caller directly, without the
        ' console logging the other methods do.
        Dim Resutlt As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(SqlQuery, ConnectionString)
        ' For example, an empty table gives 0 affected rows, so the result is False.
        Return Resutlt > 0

    End Function

#End Region

#Region " Get Option Type "

    Public Function GetOptionType() As Integer
        Try
            ' TOP 1 with no ORDER BY picks whichever row the server returns first. WITH (NOLOCK)
            ' reads without waiting on other transactions' locks, so a value written by an
            ' uncommitted transaction can be returned. The scalar is converted to Integer on
            ' assignment.
            Dim Result As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteScalar("SELECT Top 1 OptionTypeId FROM [Configuration] with (nolock) ", ConnectionString)
            Return Result
        Catch ex As Exception
            Dim Message As String = ex.Message
            Console.WriteLine(String.Format("Fail Get Option Type Id. Error detail: {0}", Message))
            ' Only the message text is passed on. The console line adds context that the thrown
            ' exception does not carry.
            Throw New Exception(Message)
        End Try
    End Function

#End Region

#Region " Get Option Type "

    ''' <summary>
    ''' Actualiza el tipo de pantalla que se usará en el proceso
    ''' </summary>
    ''' <returns>Indica si se realizó el cambio o no</returns>
    Public Function UpdateOptionTypeId() As Integer
        ' Sets OptionTypeId to 2 on every row of the table, since the UPDATE has no WHERE clause.
        Try
            ' The UPDATE and SELECT @@ROWCOUNT run as one batch, so ExecuteScalar returns the
            ' number of rows the UPDATE affected: for example, 1 for a single-row table or 0 for
            ' an empty one.
            Dim Result As Integer = PROCNASA.DataAccess.SqlHelper.ExecuteScalar("UPDATE [Configuration] SET OptionTypeId = 2; SELECT @@ROWCOUNT", ConnectionString)
            Return Result
        Catch ex As Exception
            Dim Message As String = ex.Message
            Console.WriteLine(String.Format("It was not possible to update the type of configuration. Error detail: {0}", Message))
            ' As in GetOptionType, the exception thrown keeps only the original message. The
            ' context appears only in the console line.
            Throw New Exception(Message)
        End Try
    End Function

#End Region

End Class
End Namespace
