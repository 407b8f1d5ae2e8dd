Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.DataLayer
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>ABCP/: users, permissions, groups, messages, lock table and systems.</summary>
<Collection("StandIn")>
Public Class ABCPTests
    ''' <summary>
    ''' The fixture is injected by xUnit, which gives every test class in the "StandIn" collection
    ''' the same instance and runs those tests one after another.
    ''' </summary>
    Private ReadOnly Db As StandInFixture
    ''' <summary>
    ''' Shared rather than per instance because xUnit builds a new ABCPTests object for every test.
    ''' UniqueNumber locks on it because Random is not thread-safe.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()

    Public Sub New(fixture As StandInFixture)
        Db = fixture
    End Sub

    ''' <summary>A text unique to this run, so tests that share a database don't see each other's rows.</summary>
    Private Shared Function Unique(prefix As String) As String
        ' The "N" format gives 32 hex digits with no hyphens, and only the first six are kept. For
        ' example, Unique("Pass") yields "Pass" plus six hex characters. Callers that take
        ' Substring(1, 4) rely on the prefix being one character.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 6)
    End Function

    Private Shared Function UniqueNumber() As Integer
        SyncLock Rnd
            ' Next's upper bound is exclusive, so results run from 100000 to 899999999. They are
            ' always positive, which is why negating one later gives an id that no insert in these
            ' tests uses.
            Return Rnd.Next(100000, 900000000)
        End SyncLock
    End Function

    Private Function FreshPass() As String
        ' Builds a new database from the Pass script under a unique name and hands back what the
        ' data classes take as their connection text. Tests that count whole tables depend on
        ' starting from this empty database.
        Return Db.CreateDatabase(Unique("Pass"), ModGlobal.PassCreateDatabaseScript)
    End Function

    Private Shared Function NewUser(login As String, initials As String) As CLS_UserInfo
        ' Every field is filled so that a read-back can be compared field by field. The password
        ' carries an apostrophe to exercise SQL quoting, and the hours carry a fixed date part
        ' that the user test expects back unchanged.
        Return New CLS_UserInfo With {.Login = login, .Initials = initials, .Name = "Usuario " & initials, .Password = "s3cr'et",
            .Code = "C-" & initials, .Days = "LMXJV", .Email = login & "@example.com", .InitialDay = 1, .FinalDay = 5,
            .InitialHour = New Date(2024, 1, 1, 8, 30, 0), .FinalHour = New Date(2024, 1, 1, 17, 45, 0), .Level = 2, .PositionId = 3, .ChiefId = 7}
    End Function

    Private Shared Function Scalar(sql As String, cs As String) As Object
        Return DataAccess.SqlHelper.ExecuteScalar(sql, cs)
    End Function

    <Fact>
    Public Sub Permission_InsertReadUpdateAndCreateSystemPermission()
        ' A fresh database keeps permission ids and the user-permission counts free of rows left
        ' by other tests.
        Dim cs = FreshPass()
        Dim dal As New CLS_Permission(cs)
        Dim id1 = dal.Insert(New CLS_PermissionInfo With {.SystemId = 1, .Index = 0, .Description = "Ver reportes"})
        Dim id2 = dal.Insert(New CLS_PermissionInfo With {.SystemId = 1, .Index = 1, .Description = "Editar d'Artagnan"})
        Assert.True(id1 > 0 AndAlso id2 > id1)

        Assert.Equal("Editar d'Artagnan", dal.GetEntityObject(id2).Description)
        ' This overload looks a permission up by its (system, index) pair instead of by id. An
        ' unknown pair yields Nothing, as the next check shows.
        Dim byPair = dal.GetEntityObject(1, 0)
        Assert.Equal(id1, byPair.Id)
        Assert.Equal(0, byPair.Index)
        Assert.Null(dal.GetEntityObject(9, 9))

        byPair.Description = "Ver y exportar reportes"
        ' Update reports the number of rows it changed, so one matched row gives 1.
        Assert.Equal(1, dal.Update(byPair))
        Assert.Equal("Ver y exportar reportes", dal.GetEntityObject(id1).Description)

        ' Users must exist before CreateSystemPermission is called with grant True, because the
        ' grant adds one user-permission row per user present at that moment.
        Dim users As New CLS_User(cs)
        users.Insert(NewUser("ana", "ANA"))
        users.Insert(NewUser("beto", "BET"))
        ' The pair (1, 0) already exists, so CreateSystemPermission returns the existing id and
        ' inserts nothing. Granting is False here, so no user rows are added.
        Assert.Equal(id1, dal.CreateSystemPermission(1, 0, "Ver reportes", False))
        Dim id3 = dal.CreateSystemPermission(2, 5, "Cerrar periodo", True)
        Assert.True(id3 > id2)
        Assert.Equal("Cerrar periodo", dal.GetEntityObject(2, 5).Description)
        ' Two users are present, so the new permission must have exactly 2 user-permission rows.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tca_user_permission WHERE PERMISSION_ID = " & id3, cs)))

        ' Insert(Nothing) raises a plain Exception whose message includes the shared null-object
        ' text.
        Dim ex = Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
        Assert.Contains(Constantes.MessageObjectNullOrEmpty, ex.Message)
    End Sub

    <Fact>
    Public Sub User_InsertReadUpdateFindAndHelpTable()
        ' With no connection text the class uses its default database, which other tests share.
        ' That is why logins and initials come from Unique.
        Dim dal As New CLS_User()
        Dim tag = Unique("u")
        ' tag is "u" plus six hex characters, so Substring(1, 4) takes the first four hex
        ' characters. Uppercased and followed by "A", that makes five-character initials.
        Dim first = NewUser(tag & "a", tag.Substring(1, 4).ToUpper() & "A")
        first.UseMail = True
        Dim second = NewUser(tag & "b", tag.Substring(1, 4).ToUpper() & "B")
        second.Level = 9
        Dim id1 = dal.Insert(first)
        Dim id2 = dal.Insert(second)
        Assert.True(id1 > 0 AndAlso id2 > id1)

        Dim read = dal.GetEntityObject(id1)
        Assert.Equal(first.Login, read.Login)
        ' The password comes back exactly as stored, apostrophe included.
        Assert.Equal("s3cr'et", read.Password)
        Assert.True(read.UseMail)
        Assert.Equal(3, read.PositionId)
        Assert.Equal(New Date(2024, 1, 1, 17, 45, 0), read.FinalHour)
        ' The string overload finds a user by login.
        Assert.Equal(id2, dal.GetEntityObject(second.Login).Id)
        Assert.Null(dal.GetEntityObject("nadie-" & tag))

        read.Name = "Ana María O'Neil"
        read.Password = "nueva"
        read.UseMail = False
        Assert.Equal(1, dal.Update(read))
        Dim updated = dal.GetEntityObject(first.Login)
        Assert.Equal("Ana María O'Neil", updated.Name)
        Assert.Equal("nueva", updated.Password)
        Assert.False(updated.UseMail)

        ' The criteria combine code, level and password. Only the second user has level 9, so
        ' exactly one match is expected.
        Dim found = dal.FindBy(New CLS_UserInfo With {.Code = second.Code, .Level = 9, .Password = "s3cr'et"})
        Assert.Equal(id2, Assert.Single(found).Id)
        ' A FindBy with no matches returns Nothing rather than an empty list.
        Assert.Null(dal.FindBy(New CLS_UserInfo With {.Login = first.Login, .Level = 9}))

        Dim help = dal.GetSimpleHelpTable()
        ' The help table is a DataTable that may hold users from other tests, so the
        ' DataTable.Select filter narrows it to the two logins created here.
        Assert.Equal(2, help.Select("LOGIN IN ('" & first.Login & "', '" & second.Login & "')").Length)

        Dim ex = Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
        Assert.Contains("no puede ser nulo", ex.Message)
    End Sub

    <Fact>
    Public Sub SuperUser_InsertBothWaysUpdateAndFind()
        ' The SuperUser class writes to the Minetra database, which is why the checks below query
        ' it through DbMinetraConnectionString.
        Dim dal As New CLS_SuperUser()
        Dim tag = Unique("s")
        Dim user As New CLS_SuperUserInfo With {.Login = tag & "a", .Initials = tag.ToUpper(), .Name = "Super A", .Password = "clave'1",
            .Code = "SA", .Days = "LMXJV", .Email = "a@example.com", .InitialDay = 1, .FinalDay = 5, .Level = 1, .PositionId = 4,
            .UseMail = True, .Telefono = "555-0101", .InitialHour = New Date(2024, 1, 1, 9, 0, 0), .FinalHour = New Date(2024, 1, 1, 18, 15, 0)}
        Dim id1 = dal.Insert(user)
        ' The two-argument Insert stores its second argument in the LICENSE_SERIAL column, as
        ' checked right after.
        Dim id2 = dal.Insert(New CLS_SuperUserInfo With {.Login = tag & "b", .Initials = tag.ToUpper() & "B", .Name = "Super B", .Password = "clave2",
            .Level = 1, .InitialHour = New Date(2024, 1, 1), .FinalHour = New Date(2024, 1, 1)}, "LIC-" & tag)
        Assert.True(id1 > 0 AndAlso id2 > id1)
        Assert.Equal("LIC-" & tag, Scalar("SELECT LICENSE_SERIAL FROM MINETRA_SUPERUSERS WHERE ID = " & id2, [GLOBAL].CONFIG_CORP.DbMinetraConnectionString))

        Dim read = Assert.Single(dal.FindBy(New CLS_SuperUserInfo With {.Login = user.Login}))
        Assert.Equal(id1, read.Id)
        Assert.Equal("clave'1", read.Password)
        Assert.Equal("555-0101", read.Telefono)
        Assert.True(read.UseMail)
        Assert.Equal(New Date(2024, 1, 1, 18, 15, 0), read.FinalHour)

        ' Seeds a log row for these initials with the serial 'OLD', so the check after Update can
        ' show that Update rewrote it.
        DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO OS_LOGS_FITCHECK (INITIALS, LICENSE_SERIAL) VALUES ('" & read.Initials & "', 'OLD')", [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)
        Dim serial = [GLOBAL].CONFIG_CORP.LicenseSerial
        Try
            ' Update is expected to copy the global LicenseSerial into OS_LOGS_FITCHECK. The
            ' Finally block restores the global even if Update throws, so later tests see the
            ' original value.
            [GLOBAL].CONFIG_CORP.LicenseSerial = "SERIAL-" & tag
            read.Email = "nuevo@example.com"
            dal.Update(read)
        Finally
            [GLOBAL].CONFIG_CORP.LicenseSerial = serial
        End Try
        Assert.Equal("nuevo@example.com", Assert.Single(dal.FindBy(New CLS_SuperUserInfo With {.Id = id1})).Email)
        Assert.Equal("SERIAL-" & tag, Scalar("SELECT LICENSE_SERIAL FROM OS_LOGS_FITCHECK WHERE INITIALS = '" & read.Initials & "'", [GLOBAL].CONFIG_CORP.DbMinetraConnectionString))

        Assert.Equal(id2, Assert.Single(dal.FindBy(New CLS_SuperUserInfo With {.Login = tag & "b", .Password = "clave2"})).Id)
        Dim ex = Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
        Assert.Contains("no puede ser nulo", ex.Message)
    End Sub

    <Fact>
    Public Sub ProjectPermitGroup_ReadsPermitsPerGroupAndPerProject()
        Dim cs = [GLOBAL].CONFIG_CORP.DbMinetraConnectionString
        ' The group key includes an apostrophe to test quoting, so the SQL literals below double
        ' it. The project key has none.
        Dim group = Unique("G'"), project = Unique("P")
        ' Each row gives group key, project key, custom permission name, custom index and active
        ' flag. Group rows leave the project NULL and project rows leave the group NULL.
        For Each row In {"'" & group.Replace("'", "''") & "', NULL, 'Reportes', 1, 1", "'" & group.Replace("'", "''") & "', NULL, 'Cierre', 2, 0",
                         "NULL, '" & project & "', 'Reportes', 1, 1", "NULL, '" & project & "', 'Cierre', 2, 0", "NULL, '" & project & "', 'Exportar', 3, 1"}
            DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO tca_Permiso_Project (Clave_Grupo, Clave_Proyecto, Permiso_Custom, Indice_Custom, Activo) VALUES (" & row & ")", cs)
        Next
        Dim dal As New CLS_ProjectPermitGroup()

        ' Per group, the result is keyed by permission name and maps to its active flag.
        Dim byGroup = dal.GetProjectPermissions(group)
        Assert.Equal(2, byGroup.Count)
        Assert.True(CBool(byGroup("Reportes")))
        Assert.False(CBool(byGroup("Cierre")))

        ' Per project, the result is keyed by custom index. For example, index 3 is "Exportar",
        ' which is active, and index 2 is "Cierre", which is inactive.
        Dim byProject As Hashtable = dal.GetPermissionsByProject(project)
        Assert.Equal(3, byProject.Count)
        Assert.True(CBool(byProject(3)))
        Assert.False(CBool(byProject(2)))
        ' An unknown group yields an empty collection, not Nothing.
        Assert.Empty(dal.GetProjectPermissions("sin grupo"))
    End Sub

    <Fact>
    Public Sub ProjectPermit_SavesAndReadsBackPerUser()
        Dim dal As New CLS_ProjectPermit()
        Dim initials = Unique("O'")
        Assert.True(dal.SaveProjectPermitions(initials, New Hashtable From {{1, True}, {2, False}, {3, True}}))
        ' Saving only {2: True} leaves entries 1 and 3 in place, as the three-entry read shows.
        ' Saving therefore updates the given indexes without replacing the whole set.
        Assert.True(dal.SaveProjectPermitions(initials, New Hashtable From {{2, True}}))

        Dim read = dal.GetProjectPermitions(initials)
        Assert.Equal(3, read.Count)
        Assert.True(CBool(read(1)))
        Assert.True(CBool(read(2)))
        Assert.True(CBool(read(3)))
        ' Four audit rows means one per saved entry: three from the first save and one from the
        ' second.
        Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM tca_Permiso_Auditoria WHERE Id_Objeto = '" & initials.Replace("'", "''") & "'", dal.ConnectionString)))

        Dim named = Unique("N")
        DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO tca_Permiso_Project (Iniciales, Permiso, Indice, Activo) VALUES ('" & named & "', 'Reportes', 4, 1)", dal.ConnectionString)
        ' This row has no Indice. The reader returns 99 for it, so ordering by indice puts it
        ' after index 4.
        DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO tca_Permiso_Project (Iniciales, Permiso, Activo) VALUES ('" & named & "', 'Cierre', 0)", dal.ConnectionString)
        ' Each item is a (name, active, indice) tuple, compared below with tuple literals.
        Dim list = dal.GetProjectPermitionsDbMinetra(named).OrderBy(Function(p) p.indice).ToList()
        Assert.Equal(("Reportes", True, 4), list(0))
        Assert.Equal(("Cierre", False, 99), list(1))
    End Sub

    <Fact>
    Public Sub RelGroupUser_InsertReadUpdateAndFind()
        Dim dal As New CLS_RelGroupUser()
        ' A random group id means FindBy by group sees only the two rows inserted here.
        Dim groupId = UniqueNumber()
        ' The time includes seconds so the round-trip checks that precision.
        Dim created = New Date(2024, 3, 25, 16, 40, 5)
        Dim id1 = dal.Insert(New CLS_RelGroupUserInfo With {.GroupId = groupId, .UserId = 11, .Status = CLS_RelGroupUserInfo.eStatus.Active, .CreateDate = created, .CreateUser = "d'Ana"})
        ' This overload takes an extra string argument. The test only checks that a higher id
        ' comes back.
        Dim id2 = dal.Insert(New CLS_RelGroupUserInfo With {.GroupId = groupId, .UserId = 12, .Status = CLS_RelGroupUserInfo.eStatus.Active, .CreateDate = created, .CreateUser = "admin"}, "MODELO-1")
        Assert.True(id1 > 0 AndAlso id2 > id1)

        Dim read = dal.GetEntityObject(id1)
        Assert.Equal(created, read.CreateDate)
        Assert.Equal("d'Ana", read.CreateUser)
        Assert.Equal(CLS_RelGroupUserInfo.eStatus.Active, read.Status)

        read.Status = CLS_RelGroupUserInfo.eStatus.Inactive
        dal.Update(read)
        Assert.Equal(CLS_RelGroupUserInfo.eStatus.Inactive, dal.GetEntityObject(id1).Status)

        Assert.Equal(2, dal.FindBy(New CLS_RelGroupUserInfo With {.GroupId = groupId}).Count)
        ' id1 was set Inactive above, so filtering by Active leaves only id2.
        Assert.Equal(id2, Assert.Single(dal.FindBy(New CLS_RelGroupUserInfo With {.GroupId = groupId, .Status = CLS_RelGroupUserInfo.eStatus.Active})).Id)
        Assert.Null(dal.GetEntityObject(-1))

        Dim ex = Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
        ' This class reports a null insert as "Invalid Parameter", not with the null-object text
        ' the other classes use.
        Assert.Contains("Invalid Parameter", ex.Message)
    End Sub

    <Fact>
    Public Sub Message_SendReadListMarkDeleteAndAgendaFlags()
        Dim dal As New CLS_Message()
        ' Random receiver and sender ids keep the unread and sent counts limited to this test's
        ' messages.
        Dim userId = UniqueNumber(), senderId = UniqueNumber()
        ' The message is 166 characters long (80 + 80 + 6) and includes an apostrophe. Reading it
        ' back whole checks both length and quoting.
        Dim longText = New String("a"c, 80) & New String("b"c, 80) & "fin'al"
        Dim id1 = dal.Insert(New CLS_MessageInfo With {.DestinationId = userId, .SenderId = senderId, .SenderName = "Oficina", .Message = longText,
            .Asunto = "Junta", .Ubicacion = "Sala 2", .MessageType = CLS_MessageInfo.eMessageType.Notification, .NeedReadConfirmation = True,
            .InitialDate = New Date(2030, 5, 6), .FinalDate = New Date(2030, 5, 7), .CreationHour = "10:15"})
        ' Only the required fields are set, so the type, status and dates keep their defaults.
        Dim id2 = dal.Insert(New CLS_MessageInfo With {.DestinationId = userId, .SenderId = senderId, .Message = "Hola", .Asunto = "Aviso"})
        Assert.True(id1 > 0 AndAlso id2 > id1)
        Assert.Equal(2, dal.GetNewMessageCount(userId))

        Dim read = dal.GetMessage(id1)
        Assert.Equal(longText, read.Message)
        Assert.Equal("Junta", read.Asunto)
        Assert.Equal("Sala 2", read.Ubicacion)
        Assert.Equal(CLS_MessageInfo.eMessageType.Notification, read.MessageType)
        Assert.Equal(CLS_MessageInfo.eStatus.Unread, read.Status)
        ' The creation date is set at insert time to the current day, so only its date part is
        ' compared.
        Assert.Equal(Date.Today, read.CreationDate.Date)
        Assert.Equal(New Date(2030, 5, 7), read.FinalDate)
        Assert.Null(dal.GetMessage(-1))

        read.Status = CLS_MessageInfo.eStatus.Readed
        Assert.Equal(1, dal.Update(read))
        ' Marking id1 as read leaves one unread message for this user.
        Assert.Equal(1, dal.GetNewMessageCount(userId))
        Assert.Equal(id1, Assert.Single(dal.FindBy(New CLS_MessageInfo With {.DestinationId = userId, .Status = CLS_MessageInfo.eStatus.Readed})).Id)
        Assert.Equal(id1, Assert.Single(dal.FindBy(New CLS_MessageInfo With {.DestinationId = userId, .MessageType = CLS_MessageInfo.eMessageType.Notification})).Id)

        Dim inbox = dal.GetAllMessageByUser(userId)
        ' The inbox is expected to list the later message (id2) before id1.
        Assert.Equal({id2, id1}, inbox.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("messageid"))).ToArray())
        ' The Readed column is 0 for the unread id2 and 1 for the read id1. The Mensaje column is
        ' expected to show the same 0, 1 pattern.
        Assert.Equal({0, 1}, inbox.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Readed"))).ToArray())
        Assert.Equal({0, 1}, inbox.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Mensaje"))).ToArray())
        Assert.Equal(2, dal.GetAllSendedMessageByUser(senderId).Rows.Count)

        ' SetNotReaded makes id1 unread again, so the count returns to 2. Deleting id2 then drops
        ' it to 1.
        dal.SetNotReaded(id1)
        Assert.Equal(2, dal.GetNewMessageCount(userId))
        dal.Delete(id2)
        Assert.Equal(1, dal.GetNewMessageCount(userId))

        ' Agenda flags: tomorrow, today before and after the current hour, yesterday, and one not flagged.
        Dim crono = UniqueNumber()
        Dim cs = dal.ConnectionString
        ' The group row links this crono id to group 7, and the agenda rows below use codigo 7.
        DataAccess.SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO CONSFND_CRONOSGROUP (cronoid, cronogroupid, CODIGO) VALUES ({0}, 7, {0})", crono), cs)
        ' Each agenda row stores its day as separate year, month and day strings, produced by the
        ' yyyy, MM and dd format specifiers. The hour is stored as text.
        Dim flag = Sub(day As Date, hour As String, flagged As Integer, subject As String)
                       DataAccess.SqlHelper.ExecuteNonQuery(String.Format(
                           "INSERT INTO CONSFND_CITASAGENDA (cronoid, codigo, USUARIOCITAID, ESTADOID, FLAGGED, ANOINICIO, MESINICIO, DIAINICIO, initialhour, messagetypeid, status, asunto, ubicacion, text1) " &
                           "VALUES ({0}, 7, {1}, 1, {2}, '{3:yyyy}', '{3:MM}', '{3:dd}', '{4}', 0, 0, '{5}', '', '')", crono, userId, flagged, day, hour, subject), cs)
                   End Sub
        flag(Date.Today.AddDays(1), "09:00:00", 1, "manana")
        ' Hours 00:00:00 and 23:59:59 fall before and after the current hour whenever the test
        ' runs, except at the exact edges of the day.
        flag(Date.Today, "00:00:00", 1, "hoy temprano")
        flag(Date.Today, "23:59:59", 1, "hoy tarde")
        flag(Date.Today.AddDays(-1), "09:00:00", 1, "ayer")
        flag(Date.Today.AddDays(2), "09:00:00", 0, "sin bandera")

        ' The count expects 2 flags while the list expects three subjects. Yesterday's row and the
        ' unflagged row appear in neither.
        Assert.Equal(2, dal.GetNewFlagsCount(userId))
        Assert.Equal({"hoy tarde", "hoy temprano", "manana"}, dal.GetNewFlags(userId).Select(Function(m) m.Asunto).OrderBy(Function(s) s).ToArray())
        ' Both listings count the four flagged rows and leave out the unflagged one.
        Assert.Equal(4, dal.GetAllFlagsByUser(userId).Rows.Count)
        Assert.Equal(4, dal.GetFlagsByUser(userId).Count)
    End Sub

    <Fact>
    Public Sub LockTable_CountsFailedSignInsPerMac()
        Dim mac = Unique("AA-BB-")
        ' CLS_LockTable is used only through shared members, with no instance.
        Assert.True(CLS_LockTable.ExitsTable())
        Assert.Equal(0, CLS_LockTable.GetLoginRetries(mac))
        Assert.True(CLS_LockTable.IncreaseLoginRetries(mac, "PC de prueba"))
        ' The lowercase MAC adds to the same counter, giving 2, so the lookup ignores case.
        Assert.True(CLS_LockTable.IncreaseLoginRetries(mac.ToLower(), "PC de prueba"))
        Assert.Equal(2, CLS_LockTable.GetLoginRetries(mac.ToLower()))
        Assert.True(CLS_LockTable.ResetLoginRetries(mac, "PC de prueba"))
        Assert.Equal(0, CLS_LockTable.GetLoginRetries(mac))
        ' After a reset the row for the MAC still exists with its count back at zero, rather than
        ' being deleted.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM LOCKED_MAC WHERE MAC = '" & mac & "'", [GLOBAL].CONFIG.PassConnectionString)))
    End Sub

    <Fact>
    Public Sub System_InsertReadUpdate()
        Dim dal As New CLS_System()
        ' Codes come from Unique because the system lookup by code runs against a database shared
        ' with other tests.
        Dim code1 = Unique("SYS"), code2 = Unique("SYS")
        Dim id1 = dal.Insert(New CLS_SystemInfo With {.Code = code1, .Description = "Nómina", .WorkingPath = "C:\Nomina"})
        Dim id2 = dal.Insert(New CLS_SystemInfo With {.Code = code2, .Description = "Contabilidad d'Or", .WorkingPath = "/srv/conta"})
        Assert.True(id1 > 0 AndAlso id2 > id1)

        Assert.Equal(code1, dal.GetEntityObject(id1).Code)
        Dim read = dal.GetEntityObject(code2)
        Assert.Equal(id2, read.Id)
        Assert.Equal("Contabilidad d'Or", read.Description)
        ' An unknown code yields Nothing.
        Assert.Null(dal.GetEntityObject("no existe"))

        read.WorkingPath = "/srv/contabilidad"
        Assert.Equal(1, dal.Update(read))
        Assert.Equal("/srv/contabilidad", dal.GetEntityObject(id2).WorkingPath)

        Dim ex = Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
        Assert.Contains("Null SystemInfo object", ex.Message)
    End Sub

    <Fact>
    Public Sub Permission_CreateSystemPermission_GrantsOnlyWhenAskedAndSkipsInvalidArguments()
        Dim cs = FreshPass()
        Dim users As New CLS_User(cs)
        users.Insert(NewUser("carla", "CAR"))
        Dim dal As New CLS_Permission(cs)

        ' With grant False, the new permission gets no user-permission rows, even though a user
        ' exists.
        Dim id = dal.CreateSystemPermission(3, 0, "Sin asignar", False)
        Assert.True(id > 0)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tca_user_permission", cs)))

        users.Insert(NewUser("dario", "DAR"))
        ' For an existing pair, granting returns the same id and gives it to every current user:
        ' here both "carla" and "dario".
        Assert.Equal(id, dal.CreateSystemPermission(3, 0, "Sin asignar", True))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tca_user_permission WHERE PERMISSION_ID = " & id, cs)))
        ' Repeating the grant adds no duplicate rows; the total stays at 2.
        Assert.Equal(id, dal.CreateSystemPermission(3, 0, "Sin asignar", True))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tca_user_permission", cs)))

        ' A system id of 0, a negative index and an empty description each make
        ' CreateSystemPermission return 0 without inserting, as the count of 1 shows.
        Assert.Equal(0, dal.CreateSystemPermission(0, 1, "Sistema 0", True))
        Assert.Equal(0, dal.CreateSystemPermission(3, -1, "Indice negativo", True))
        Assert.Equal(0, dal.CreateSystemPermission(3, 1, "", True))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tca_permission", cs)))
    End Sub

    <Fact>
    Public Sub Permission_InsertOfAnExistingPairAddsNothingAndUpdateOfNothingIsWrappedTwice()
        Dim dal As New CLS_Permission(FreshPass())
        Assert.True(dal.Insert(New CLS_PermissionInfo With {.SystemId = 4, .Index = 2, .Description = "Uno"}) > 0)
        ' Inserting a pair that already exists returns 0 and keeps the first description.
        Assert.Equal(0, dal.Insert(New CLS_PermissionInfo With {.SystemId = 4, .Index = 2, .Description = "Otro"}))
        Assert.Equal("Uno", dal.GetEntityObject(4, 2).Description)

        Dim ex = Assert.Throws(Of Exception)(Function() dal.Update(Nothing))
        ' Update of Nothing wraps the null-object text in the update-script error, then wraps that
        ' in the update error. The expected message rebuilds this with two String.Format calls.
        Assert.Equal(String.Format(Constantes.MessaqeUpdateError, String.Format(Constantes.MessageGetUpdateScriptError, Constantes.MessageObjectNullOrEmpty)), ex.Message)
    End Sub

    <Fact>
    Public Sub User_KeepsHoursGivenAsTimesOfDay()
        Dim dal As New CLS_User()
        Dim user = NewUser(Unique("t"), "TOD")
        ' A VB time-only literal has the default date part. Equality after the read-back means the
        ' stored hour keeps that date part as well.
        user.InitialHour = #8:30:00 AM#
        user.FinalHour = #6:15:00 PM#
        Dim read = dal.GetEntityObject(dal.Insert(user))
        Assert.Equal(#8:30:00 AM#, read.InitialHour)
        Assert.Equal(#6:15:00 PM#, read.FinalHour)
    End Sub

    <Fact>
    Public Sub RelGroupUser_FindByWithNoCriteriaAndUpdateOfNothingFail()
        Dim dal As New CLS_RelGroupUser()
        ' FindBy with no criteria set throws, and the message starts with the class and method
        ' name.
        Dim ex = Assert.Throws(Of Exception)(Function() dal.FindBy(New CLS_RelGroupUserInfo()))
        Assert.StartsWith("Clase - Componente: CLS_RelGroupUser.FindBy.Error:", ex.Message)
        Assert.Throws(Of Exception)(Function() dal.Update(Nothing))
        ' A negated UniqueNumber is a group id that no insert here creates, so FindBy returns
        ' Nothing.
        Assert.Null(dal.FindBy(New CLS_RelGroupUserInfo With {.GroupId = -UniqueNumber()}))
    End Sub
End Class
