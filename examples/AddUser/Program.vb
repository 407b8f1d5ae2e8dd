' Example caller of the library: points [GLOBAL].CONFIG at a running SQL Server (or its stand-in,
' host and port from App.config), creates the Pass database from ModGlobal.PassCreateDatabaseScript
' when it is missing, registers a user through ABCP.DataLayer.CLS_User, reads it back by login and
' prints it. Usage: mono AddUser.exe [login] [name]
Imports System.Configuration
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.DataLayer
Imports LORVAVEX.PROCNASA

''' <summary>
''' Main builds two connection strings to one server, one for master and one for the target
''' database, and stores the target one in [GLOBAL].CONFIG before any CLS_User is created. CREATE
''' DATABASE runs on the master string and must finish before the schema script runs on the target
''' string. The user is looked up by login and inserted only when absent, then read again so the
''' fields printed are the stored ones. Any exception is caught once, its message goes to standard
''' error and the exit code is 1.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        Dim server = Setting("Host", "127.0.0.1") & "," & Setting("Port", "14330")
        Dim user = Setting("User", "sa"), password = Setting("Password", "standin")
        Dim database = Setting("PassDatabase", "Pass")
        ' Missing arguments fall back one by one, so a single argument sets only the login.
        Dim login = If(args.Length > 0, args(0), "mlopez")
        Dim name = If(args.Length > 1, args(1), "María López")

        Try
            Dim master = DataAccess.SqlHelper.BuildSQLConnectionString(server, user, password, "master")
            ' Same server and credentials as the master string; only the database differs.
            Dim pass = DataAccess.SqlHelper.BuildSQLConnectionString(server, user, password, database)
            [GLOBAL].CONFIG = New BusinessLayer.CLS_Config99 With {.Server = server, .Username = user, .Password = password,
                                                                   .DbPass = database, .PassConnectionString = pass}

            If Not DatabaseExists(master, database) Then
                ' Doubling "]" keeps the name inside one bracketed identifier, so "Pa]ss" becomes
                ' "[Pa]]ss]".
                DataAccess.SqlHelper.ExecuteNonQuery("CREATE DATABASE [" & database.Replace("]", "]]") & "]", master)
                ' The script runs only right after creation; a database that already exists is
                ' never scripted again, even if an earlier script run stopped partway.
                DataAccess.SqlHelper.ExecuteNonQuery(ModGlobal.PassCreateDatabaseScript, pass)
                Console.WriteLine("Created database {0} on {1}.", database, server)
            End If

            Dim users As New CLS_User()
            ' Nothing is taken to mean no row for this login.
            Dim stored = users.GetEntityObject(login)
            If stored Is Nothing Then
                ' Initials are the first three characters at most, upper-cased: "mlopez" gives
                ' "MLO", "ab" gives "AB". The hours are today at 08:00 and 17:30.
                Dim id = users.Insert(New CLS_UserInfo With {
                    .Login = login, .Name = name, .Password = "cambiar", .Initials = login.Substring(0, Math.Min(3, login.Length)).ToUpper(),
                    .Email = login & "@example.com", .Level = 1, .Days = "LMXJV", .InitialDay = 1, .FinalDay = 5,
                    .InitialHour = Date.Today.AddHours(8), .FinalHour = Date.Today.AddHours(17.5)})
                Console.WriteLine("Registered user {0} with id {1}.", login, id)
                ' Read again so Id and any values the database fills are shown as stored.
                stored = users.GetEntityObject(login)
            Else
                Console.WriteLine("User {0} is already registered.", login)
            End If

            Console.WriteLine("Id:       {0}", stored.Id)
            Console.WriteLine("Login:    {0}", stored.Login)
            Console.WriteLine("Name:     {0}", stored.Name)
            Console.WriteLine("Initials: {0}", stored.Initials)
            Console.WriteLine("Email:    {0}", stored.Email)
            Console.WriteLine("Level:    {0}", stored.Level)
            Console.WriteLine("Password: {0}", stored.Password)
            ' HH:mm prints only the time part of each Date.
            Console.WriteLine("Hours:    {0:HH:mm}-{1:HH:mm}, days {2} to {3} ({4})", stored.InitialHour, stored.FinalHour, stored.InitialDay, stored.FinalDay, stored.Days)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' DB_ID returns NULL for an unknown name, which ExecuteScalar hands back as DBNull, so DBNull
    ''' means no database. The name travels as a parameter, not as SQL text.
    ''' </summary>
    Private Function DatabaseExists(master As String, database As String) As Boolean
        Using connection As New SqlConnection(master), command As New SqlCommand("SELECT DB_ID(@name)", connection)
            command.Parameters.AddWithValue("@name", database)
            connection.Open()
            Return Not IsDBNull(command.ExecuteScalar())
        End Using
    End Function

    Private Function Setting(key As String, fallback As String) As String
        Dim value = ConfigurationManager.AppSettings(key)
        ' A missing key and an empty value both give the fallback.
        Return If(String.IsNullOrEmpty(value), fallback, value)
    End Function

End Module
