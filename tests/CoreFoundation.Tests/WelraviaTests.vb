Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>Welravia/: configuration, product version, module and session variables, option types, task lists.</summary>
<Collection("StandIn")>
Public Class WelraviaConfigTests
    ''' <summary>
    ''' The one StandInFixture instance is shared by every test class in the "StandIn" collection.
    ''' Tests that use the configured default databases therefore pick their own ids, codes or tags,
    ''' or create a fresh database, so rows from other tests cannot match.
    ''' </summary>
    Private ReadOnly Db As StandInFixture

    ''' <summary>
    ''' xUnit passes in the collection's single fixture instance through this constructor.
    ''' </summary>
    Public Sub New(fixture As StandInFixture)
        Db = fixture
    End Sub

    ''' <summary>A fresh Welravia database, for the classes that read the first row of a table.</summary>
    Private Function NewWelraviaDatabase(name As String) As String
        ' An 8-character slice of a new GUID makes each name distinct, for example "WelVer" plus
        ' eight hex digits. Each call therefore creates an empty database, so classes that read a
        ' table's first row see only this test's row.
        Return Db.CreateDatabase(name & Guid.NewGuid().ToString("N").Substring(0, 8), ModGlobal.WelraviaCreateDatabaseScript)
    End Function

    ''' <summary>
    ''' Checks product info through insert, read and update, and checks the exception Insert raises
    ''' for a null entity.
    ''' </summary>
    <Fact>
    Public Sub ProductInfo_InsertsReadsAndUpdatesTheVersion()
        Dim dal As New Welravia.DataLayer.CLS_ProductInfo With {.ConnectionString = NewWelraviaDatabase("WelVer")}
        ' On an empty table GetEntityObject still returns an entity, with WelraviaVersion as
        ' String.Empty rather than Nothing.
        Assert.Equal(String.Empty, dal.GetEntityObject().WelraviaVersion)

        ' Insert returns the new identity, so a positive value means the row was written.
        Dim id = dal.Insert(New Welravia.EntityObjects.CLS_ProductInfo With {.WelraviaVersion = "4.2.0"})
        Assert.True(id > 0)
        Dim version = dal.GetEntityObject()
        ' CLng brings id to Long so that Assert.Equal compares it with version.Id.
        Assert.Equal(CLng(id), version.Id)
        Assert.Equal("4.2.0", version.WelraviaVersion)

        ' The embedded single quotes check that text with quote characters is written and read
        ' back unchanged.
        version.WelraviaVersion = "4.3.1 'beta'"
        dal.Update(version)
        Assert.Equal("4.3.1 'beta'", dal.GetEntityObject().WelraviaVersion)

        ' Assert.Throws(Of Exception) needs the thrown type to be exactly Exception, not a
        ' subclass. The message text is matched as a fragment.
        Dim ex = Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
        Assert.Contains("No pudo determinarse", ex.Message)
    End Sub

    ''' <summary>
    ''' Module variables are keyed by module name and variable name. This test checks insert,
    ''' update, load-by-key, filtered search and delete.
    ''' </summary>
    <Fact>
    Public Sub ModuleVariables_InsertUpdateFindByAndDelete()
        Dim created = New Date(2024, 3, 12, 10, 30, 0)
        Dim rate As New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9", .VariableName = "RATE", .Description = "Tasa", .Type = "N", .CreateDate = created, .Mode = "A"}
        Dim name As New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9", .VariableName = "NAME", .Description = "Cliente's", .Type = "T", .CreateDate = created, .Mode = "A"}
        Dim dal As New CLS_ModuleVariablesDAL(New CLS_ModuleVariablesInfo)
        Assert.NotEqual(-1, dal.Insert(rate))
        Assert.NotEqual(-1, dal.Insert(name))
        ' Inserting the same module/variable pair a second time returns -1. The asserts treat -1
        ' as the failure result of Insert, Update and Delete.
        Assert.Equal(-1, dal.Insert(rate))

        rate.Description = "Tasa diaria"
        Assert.NotEqual(-1, dal.Update(rate))
        Dim loaded As New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9", .VariableName = "RATE"}
        Dim reader As New CLS_ModuleVariablesDAL(loaded)
        Assert.Equal("Tasa diaria", loaded.Description)
        Assert.Equal(created, loaded.CreateDate)

        ' findBy filters on the fields set in the sample. ModuleName alone matches both rows, and
        ' adding Type "T" narrows the result to NAME.
        Assert.Equal(2, dal.findBy(New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9"}).Length)
        Dim byType = dal.findBy(New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9", .Type = "T"})
        Assert.Equal("Cliente's", byType.Single().Description)

        Assert.NotEqual(-1, dal.Delete(name))
        Assert.Equal("RATE", dal.findBy(New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9"}).Single().VariableName)
        ' A null sample gives Nothing, not an empty array.
        Assert.Null(dal.findBy(Nothing))
    End Sub

    ''' <summary>
    ''' Task list items are keyed by task list id and item id. This test checks their insert,
    ''' lookup, update, filtered search, single delete and bulk clear.
    ''' </summary>
    <Fact>
    Public Sub TaskListSteps_AddReadUpdateAndClear()
        ' No connection string is set here, so the default configured database is used. Task list
        ' 9036 keeps these rows apart from other tests' rows there.
        Dim det As New CLS_TASKLIST_DET()
        For i = 1 To 3
            ' Each Insert reports one affected row. ItemParam carries single quotes, and
            ' NextItemSucc is i + 1, so item 2 points to item 3.
            Assert.Equal(1, det.Insert(New CLS_TaskItemInfo With {.TaskListId = 9036, .ItemId = i, .ItemOrder = i, .ItemDescription = "Paso " & i,
                       .ItemTypeId = 2, .ItemParam = "x='" & i & "'", .NextItemSucc = i + 1, .EnabledStatus = 1}))
        Next

        Dim second = det.GetTaskListItem(9036, 2)
        Assert.Equal("Paso 2", second.ItemDescription)
        Assert.Equal("x='2'", second.ItemParam)
        Assert.Equal(3, second.NextItemSucc)

        second.ItemDescription = "Paso dos"
        second.ExecutionStatus = 1
        Assert.Equal(1, det.Update(second))
        Assert.Equal("Paso dos", det.GetTaskListItem(9036, 2).ItemDescription)
        ' A sample with only TaskListId set matches all three items.
        Assert.Equal(3, det.FindBy(New CLS_TaskItemInfo With {.TaskListId = 9036}).Count)
        Assert.Equal(2, det.FindBy(New CLS_TaskItemInfo With {.TaskListId = 9036, .ExecutionStatus = 1}).Single().ItemOrder)

        ' Delete(list, item) removes one row. ClearItems then removes the remaining two and
        ' returns True.
        Assert.Equal(1, det.Delete(9036, 3))
        Assert.True(det.ClearItems(9036))
        ' After the clear, FindBy returns Nothing rather than an empty list, and an unknown item
        ' id also gives Nothing.
        Assert.Null(det.FindBy(New CLS_TaskItemInfo With {.TaskListId = 9036}))
        Assert.Null(det.GetTaskListItem(9036, 99))
    End Sub

    ''' <summary>
    ''' Configuration rows are read as the table's first row. The test needs its own database and
    ''' checks flags, blob round-tripping, training mode, option type and reading the corporate
    ''' copy.
    ''' </summary>
    <Fact>
    Public Sub Config99_InsertGetUpdateTrainingOptionTypeAndCorporateCopy()
        Dim cfg As New CLS_CONFIG99 With {.ConnectionString = NewWelraviaDatabase("WelCfg")}
        ' Arbitrary bytes, including 0 and 255, are checked to come back byte for byte through
        ' GetLogoFileData.
        Dim logo As Byte() = {137, 80, 78, 71, 0, 255}
        Assert.Equal(1, cfg.Insert(New CLS_WelraviaConfigurationInfo With {
            .ClientName = "Hotel Sol", .SmtpServer = "smtp.example.org", .SmtpPort = 587, .SmtpLogin = "avisos", .SmtpPass = "pw",
            .SmtpSSL = True, .AdministratorEmail = "admin@example.org", .BackupNotification = True, .BackupNotificationDays = 3,
            .BackupFrecuency = 7, .LogoFileName = "logo.png", .LogoFileData = logo, .OptionTypeId = 1, .IsTraining = True, .UserName = "ADM"}))

        Dim config = cfg.GetConfig()
        Assert.True(config.Id > 0)
        Assert.Equal("Hotel Sol", config.ClientName)
        Assert.True(config.SmtpSSL)
        ' IsProxy was never set on insert, so it reads back False.
        Assert.False(config.IsProxy)
        Assert.True(config.IsTraining)
        Assert.True(config.BackupNotification)
        Assert.Equal(7, config.BackupFrecuency)
        Assert.Equal(587, config.SmtpPort)
        Assert.Equal(logo, cfg.GetLogoFileData())

        config.ClientAddress = "Av. Central 1"
        config.SmtpSSL = False
        ' Updating the existing Id affects one row. An Id 100 past it matches nothing and returns
        ' 0 without throwing.
        Assert.Equal(1, cfg.Update(config))
        Assert.Equal(0, cfg.Update(New CLS_WelraviaConfigurationInfo With {.Id = config.Id + 100}))
        ' A user name that matches nothing still yields the same single configuration row.
        Assert.Equal(config.Id, cfg.GetConfig("NADIE").Id)
        Dim updated = cfg.GetConfig("ADM")
        Assert.Equal("Av. Central 1", updated.ClientAddress)
        Assert.False(updated.SmtpSSL)
        ' The logo bytes survive the Update of the other columns.
        Assert.Equal(logo, cfg.GetLogoFileData())

        ' UpdateTrainingProject returns True, clears IsTraining and stores the given project id as
        ' LastProductionProjectId.
        Assert.True(cfg.UpdateTrainingProject(42))
        Dim production = cfg.GetConfig()
        Assert.False(production.IsTraining)
        Assert.Equal(42, production.LastProductionProjectId)

        ' One row is updated, and the option type read back becomes 2, where the insert had used
        ' 1.
        Assert.Equal(1, cfg.UpdateOptionTypeId())
        Assert.Equal(2, cfg.GetOptionType())

        ' A second instance writes into the corporate database named by [GLOBAL].CONFIG_CORP. Its
        ' passwords are stored encrypted with CLS_Encryption.Encrypt.
        Dim corp As New CLS_CONFIG99 With {.ConnectionString = [GLOBAL].CONFIG_CORP.DbMinetraConnectionString}
        corp.Insert(New CLS_WelraviaConfigurationInfo With {.SmtpServer = "smtp.corp.example", .SmtpPass = BusinessLayer.CLS_Encryption.Encrypt("s3cret"),
                    .IsProxy = True, .ProxyServer = "proxy.corp", .ProxyPort = 8080, .ProxyPass = BusinessLayer.CLS_Encryption.Encrypt("px")})
        ' GetConfigDbMinetra is called on the Welravia instance, yet it returns the row written
        ' through corp. SmtpPass and ProxyPass come back decrypted, and the unset ClientName comes
        ' back as String.Empty.
        Dim corporate = cfg.GetConfigDbMinetra()
        Assert.Equal("smtp.corp.example", corporate.SmtpServer)
        Assert.Equal("s3cret", corporate.SmtpPass)
        Assert.True(corporate.IsProxy)
        Assert.Equal("px", corporate.ProxyPass)
        Assert.Equal(String.Empty, corporate.ClientName)
    End Sub

    ''' <summary>
    ''' CLS_SESS_VARS_CAT carries its own Insert, Update and Delete. Its (module, name) constructor
    ''' loads the matching row into the new object.
    ''' </summary>
    <Fact>
    Public Sub SessionVariables_InsertReadUpdateAndDelete()
        Dim box As New CLS_SESS_VARS_CAT With {.Module_Name = "POS9", .Var_Name = "CAJA", .Var_Desc = "Caja d'Or", .Var_Type = "S", .Create_Date = New Date(2024, 3, 12), .Var_Mode = "R"}
        ' No Create_Date is given for this variable, and only its Var_Mode is checked later.
        Dim shift As New CLS_SESS_VARS_CAT With {.Module_Name = "POS9", .Var_Name = "TURNO", .Var_Desc = "Turno", .Var_Type = "N", .Var_Mode = "W"}
        Assert.NotEqual(-1, box.Insert())
        Assert.NotEqual(-1, shift.Insert())

        ' Constructing with module and name reads the stored values, including a description with
        ' an apostrophe and the exact date.
        Dim read As New CLS_SESS_VARS_CAT("POS9", "CAJA")
        Assert.Equal("Caja d'Or", read.Var_Desc)
        Assert.Equal(New Date(2024, 3, 12), read.Create_Date)
        read.Var_Desc = "Caja principal"
        Assert.NotEqual(-1, read.Update())
        Assert.Equal("Caja principal", New CLS_SESS_VARS_CAT("POS9", "CAJA").Var_Desc)
        Assert.Equal("W", New CLS_SESS_VARS_CAT("POS9", "TURNO").Var_Mode)

        Assert.NotEqual(-1, read.Delete())
        ' Loading a deleted key gives an object whose Var_Name is String.Empty instead of
        ' throwing. The other variable in the same module is untouched.
        Assert.Equal(String.Empty, New CLS_SESS_VARS_CAT("POS9", "CAJA").Var_Name)
        Assert.Equal("TURNO", New CLS_SESS_VARS_CAT("POS9", "TURNO").Var_Name)
    End Sub

    ''' <summary>
    ''' Task list headers get identity ids. This test checks insert, read, update, several FindBy
    ''' filters, help lookups, name/id lookups, delete and the null-insert error.
    ''' </summary>
    <Fact>
    Public Sub TaskLists_InsertReadUpdateFindAndDelete()
        Dim hdr As New CLS_TASKLIST_HDR()
        Dim closing = hdr.Insert(New CLS_TaskListInfo With {.Code = "TL9A", .Name = "Cierre diario", .Description = "Cierre", .EnabledStatus = True, .CreationUser = "ADM", .CurrentStep = 1})
        ' The second list leaves EnabledStatus and CurrentStep unset and turns on IsSilenceMode.
        ' Its id must come after the first one's.
        Dim backup = hdr.Insert(New CLS_TaskListInfo With {.Code = "TL9B", .Name = "Respaldo", .Description = "Copia", .CreationUser = "ADM", .IsSilenceMode = True})
        Assert.True(closing > 0)
        Assert.True(backup > closing)

        Dim list = hdr.GetTaskList(closing)
        Assert.Equal("Cierre diario", list.Name)
        Assert.True(list.EnabledStatus)
        Assert.False(list.IsSilenceMode)
        ' CreationDate was not supplied, yet it reads back as today's date. Only the date part is
        ' compared, so the clock time does not matter.
        Assert.Equal(Today, list.CreationDate.Date)

        list.Description = "Cierre del dia's"
        list.CurrentStep = 2
        Assert.Equal(1, hdr.Update(list))
        ' Looking up by Code alone finds the second list.
        Assert.Equal(backup, hdr.FindBy(New CLS_TaskListInfo With {.Code = "TL9B"}).Single().Id)
        Dim byName = hdr.FindBy(New CLS_TaskListInfo With {.Name = "Cierre diario"}).Single()
        Assert.Equal("Cierre del dia's", byName.Description)
        Assert.Equal(2, byName.CurrentStep)
        ' Several filters set together must all match: user, code and id narrow the result to the
        ' single silent list.
        Assert.True(hdr.FindBy(New CLS_TaskListInfo With {.CreationUser = "ADM", .Code = "TL9B", .Id = backup}).Single().IsSilenceMode)
        Assert.Equal(closing, hdr.SimpleHelp_FindBy(New CLS_TaskListInfo With {.Name = "Cierre diario", .CurrentStep = 2}).Single().Id)
        ' The help table must expose exactly these four columns in this order.
        Assert.Equal({"TaskList_id", "TaskList_Code", "TaskList_Name", "TaskList_Description"},
                     hdr.GetSimpleHelpTable().Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())

        ' GetTaskListName and GetTaskListId are inverse lookups between id and name.
        Assert.Equal("Respaldo", hdr.GetTaskListName(backup))
        Assert.Equal(backup, hdr.GetTaskListId("Respaldo"))

        ' The first delete affects one row. The list then reads as Nothing, and a second delete
        ' affects 0 rows.
        Assert.Equal(1, hdr.Delete(closing))
        Assert.Null(hdr.GetTaskList(closing))
        Assert.Equal(0, hdr.Delete(closing))
        ' Insert(Nothing) throws a plain Exception whose message mentions the null value.
        Dim ex = Assert.Throws(Of Exception)(Function() hdr.Insert(Nothing))
        Assert.Contains("nulo", ex.Message)
    End Sub

    ''' <summary>
    ''' Log entries are stamped with the signed-in user. The test swaps [GLOBAL].gUsuario and
    ''' restores it in Finally, because that global is shared with every other test.
    ''' </summary>
    <Fact>
    Public Sub TaskListLog_LogsARunAndFindsItByTaskListAndDate()
        Dim signedIn = [GLOBAL].gUsuario
        [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "admin", .Iniciales = "ADM"}
        Try
        Dim run = New Date(2024, 3, 12, 8, 15, 0)
        For i = 1 To 3
            ' Event_Type is 4 - i, so items 1, 2 and 3 are logged with types 3, 2 and 1, all under
            ' the same Event_Date.
            Assert.NotEqual(-1, New CLS_TASKLIST_LOG With {.TaskList_id = 9045, .TaskList_Name = "Cierre", .Item_Id = i, .Item_Order = i,
                            .Item_Desc = "Paso " & i, .Event_Type = 4 - i, .Event_Date = run, .Event_Desc = "Paso's ok", .Event_Result = 1}.Insert())
        Next

        Dim found = CLS_TASKLIST_LOG.findBy(New CLS_TASKLIST_LOG With {.TaskList_id = 9045, .Event_Date = run})
        ' The rows come back in the reverse of insertion order, matching Event_Type ascending:
        ' item 3, which has type 1, comes first.
        Assert.Equal({"Paso 3", "Paso 2", "Paso 1"}, found.Select(Function(l) l.Item_Desc).ToArray())
        Assert.Equal({1, 2, 3}, found.Select(Function(l) l.Event_Type).ToArray())
        Assert.All(found, Sub(l)
                              Assert.Equal(run, l.Event_Date)
                              Assert.Equal("ADM", l.Event_User)
                              Assert.Equal("Paso's ok", l.Event_Desc)
                          End Sub)
        ' The (task list id, event date) constructor loads an entry whose TaskList_Name is the
        ' logged one.
        Assert.Equal("Cierre", New CLS_TASKLIST_LOG(9045, run).TaskList_Name)
        ' A date one day later matches nothing, and findBy returns Nothing.
        Assert.Null(CLS_TASKLIST_LOG.findBy(New CLS_TASKLIST_LOG With {.TaskList_id = 9045, .Event_Date = run.AddDays(1)}))
        Finally
            [GLOBAL].gUsuario = signedIn
        End Try
    End Sub

    ''' <summary>
    ''' Option types hold a name, a path and an icon. GetEntityObject has overloads for lookup by id
    ''' and by name.
    ''' </summary>
    <Fact>
    Public Sub OptionTypes_InsertReadUpdateGetIdAndDelete()
        Dim exec As New CLS_EXEC02()
        Dim report = exec.Insert(New CLS_OptionTypeInfo With {.OptionType = "Reporte9", .Path = "C:\Apps\reporte.exe", .Icon = "rep.ico"})
        Dim query = exec.Insert(New CLS_OptionTypeInfo With {.OptionType = "Consulta9", .Path = "C:\Apps\consulta.exe", .Icon = "con.ico"})
        ' Identities increase, so the second insert's id is larger.
        Assert.True(query > report)
        Assert.Equal("C:\Apps\reporte.exe", exec.GetEntityObject(report).Path)

        Dim option2 = exec.GetEntityObject("Consulta9")
        Assert.Equal(query, option2.Id)
        ' The path contains an apostrophe, to check that Update stores it intact.
        option2.Path = "D:\Men's\consulta.exe"
        exec.Update(option2)
        Assert.Equal("D:\Men's\consulta.exe", exec.GetEntityObject(query).Path)
        Assert.Equal(query, exec.GetId("Consulta9"))

        exec.Delete(option2)
        ' After Delete, lookup by the old id returns an entity with Id 0 rather than Nothing. The
        ' other option type is untouched.
        Assert.Equal(0, exec.GetEntityObject(query).Id)
        Assert.Equal("Reporte9", exec.GetEntityObject(report).OptionType)
    End Sub

End Class

''' <summary>Welravia/DataLayer: menus, menu options and their files, menu permissions, ribbon.</summary>
<Collection("StandIn")>
Public Class WelraviaMenuTests
    ''' <summary>
    ''' The same shared fixture as in the configuration tests. Every test here still creates its own
    ''' Welravia database.
    ''' </summary>
    Private ReadOnly Db As StandInFixture

    Public Sub New(fixture As StandInFixture)
        Db = fixture
    End Sub

    ''' <summary>
    ''' Unique appends six hex digits from a new GUID, for example "P" becomes a 7-character code.
    ''' Unique("") yields just the six digits, which serve as a tag.
    ''' </summary>
    Private Shared Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 6)
    End Function

    ''' <summary>
    ''' Builds a new Welravia database from the create script, so menu and ribbon ids start from an
    ''' empty table.
    ''' </summary>
    Private Function FreshWelravia() As String
        Return Db.CreateDatabase(Unique("Welravia"), ModGlobal.WelraviaCreateDatabaseScript)
    End Function

    ''' <summary>
    ''' Runs a raw query against the given database, so permission rows can be counted directly.
    ''' </summary>
    Private Shared Function Scalar(sql As String, cs As String) As Object
        Return DataAccess.SqlHelper.ExecuteScalar(sql, cs)
    End Function

    ''' <summary>
    ''' Seeded Random makes the bytes repeatable: Bytes(20, 6) called again gives the same array.
    ''' Tests rebuild an expected blob this way instead of keeping the original reference.
    ''' </summary>
    Private Shared Function Bytes(count As Integer, seed As Integer) As Byte()
        Dim data(count - 1) As Byte
        Call New Random(seed).NextBytes(data)
        Return data
    End Function

    ''' <summary>
    ''' Every field is filled, and the dates carry seconds, so round-trip checks catch lost
    ''' precision. The code feeds FileFullPath, UrlDocumentation and ProgramCode.
    ''' </summary>
    Private Shared Function NewOption(code As String, description As String) As CLS_MenuOptionInfo
        Return New CLS_MenuOptionInfo With {.MenuId = 7, .ItemType = 1, .FileFullPath = "C:\Pantallas\" & code & ".exe", .ShortDescription = description,
            .LongDescription = "Pantalla de " & description, .Parameters = "/modo:1", .CreationDate = New Date(2024, 3, 15, 9, 30, 5),
            .ModificationDate = New Date(2024, 3, 16, 10, 0, 0), .CreationUser = "ANA", .ModificationUser = "BET",
            .FileDate = New Date(2024, 2, 28, 23, 59, 59), .FileSize = 5000, .UrlDocumentation = "http://ayuda/" & code, .ProgramCode = code}
    End Function

    ''' <summary>
    ''' Builds an active menu with SystemId 1 and Permit 1. A parentId of 0 makes it a top-level
    ''' menu.
    ''' </summary>
    Private Shared Function NewMenu(parentId As Integer, name As String, programCode As String) As CLS_MenuInfo
        Return New CLS_MenuInfo With {.ParentId = parentId, .OptionName = name, .Description = "Menú " & name, .IsActive = True,
            .SystemId = 1, .Permit = 1, .ProgramCode = programCode}
    End Function

    ''' <summary>
    ''' Returns the column's values in row order, so comparing with an array checks both membership
    ''' and order.
    ''' </summary>
    Private Shared Function Ids(table As DataTable, column As String) As Integer()
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(column))).ToArray()
    End Function

    ''' <summary>
    ''' Ribbon entries form a page, group and item tree: InsertParent adds pages (ItemType 0) and
    ''' groups (ItemType 1), and InsertChild adds items (ItemType 2).
    ''' </summary>
    <Fact>
    Public Sub Ribbon_PageGroupItemsUpdateReadAndRemove()
        Dim cs = FreshWelravia()
        Dim dal As New CLS_RibbonConfiguration() With {.ConnectionString = cs}
        Dim code = Unique("P")
        ' A real menu option is inserted first so the "Abrir" item can reference its id. The
        ' "Guardar" item uses 12 directly.
        Dim optionId = New CLS_FILE01(cs).Insert(NewOption(code, "Abrir"))
        Dim pageId = dal.InsertParent(New CLS_RibbonConfigurationInfo With {.ParentId = 0, .Descripcion = "Inicio", .Order = 1, .ItemType = 0, .ProgramCode = code})
        Dim groupId = dal.InsertParent(New CLS_RibbonConfigurationInfo With {.ParentId = pageId, .Descripcion = "Archivo", .Order = 1, .ItemType = 1, .ProgramCode = code})
        Dim openId = dal.InsertChild(New CLS_RibbonConfigurationInfo With {.ParentId = groupId, .Descripcion = "Abrir", .MenuOptionId = optionId, .Order = 2, .ItemType = 2, .ProgramCode = code})
        Dim saveId = dal.InsertChild(New CLS_RibbonConfigurationInfo With {.ParentId = groupId, .Descripcion = "Guardar d'Or", .MenuOptionId = 12, .Order = 3, .ItemType = 2, .ProgramCode = code})
        Assert.True(pageId > 0 AndAlso groupId > pageId AndAlso saveId > openId AndAlso openId > groupId)
        ' PageAlreadyExists matches page entries only. "Archivo" is a group's description, so it
        ' is not found.
        Assert.True(dal.PageAlreadyExists("Inicio"))
        Assert.False(dal.PageAlreadyExists("Archivo"))

        Dim open = dal.RibbonGetElementById(openId)
        open.Descripcion = "Abrir archivo"
        open.Order = 4
        ' UpdateChild returns the id of the item it updated.
        Assert.Equal(openId, dal.UpdateChild(open))
        Assert.Equal("Abrir archivo", dal.RibbonGetElementById(openId).Descripcion)

        Dim page As DataTable = dal.GetPageConfiguration("Inicio", code)
        ' The page configuration lists the group, then its items by Order. Save (Order 3) now
        ' precedes open (Order raised to 4), giving {groupId, saveId, openId}.
        Assert.Equal({groupId, saveId, openId}, Ids(page, "ID"))
        Assert.Equal("Guardar d'Or", page.Rows(1)("Descripcion"))
        ' A different program code filters out every row.
        Assert.Empty(Ids(dal.GetPageConfiguration("Inicio", "otro"), "ID"))
        ' GetOptionMenu maps a menu option id plus a program code to the ribbon item that uses it.
        Assert.Equal(saveId, dal.GetOptionMenu(12, code))
        Assert.Equal(openId, dal.GetOptionMenu(optionId, code))
        Assert.Equal(code, dal.FindProgramCodeItem(saveId))
        Assert.Null(dal.FindProgramCodeItem(0))

        ' After this call and the sweep of empty groups, the page holds the group and saveId only.
        ' The group stays because it still has an item.
        dal.RibbonRemoveItems(code, New List(Of Integer) From {openId, saveId})
        dal.RibbonRemoveEmptyGroups(pageId)
        Assert.Equal({groupId, saveId}, Ids(dal.GetPageConfiguration("Inicio", code), "ID"))
        ' RibbonRemoveItems with a list only is expected to write its statement text to a file at
        ' this path under the temp folder.
        Dim logFile = Path.Combine(Path.GetTempPath(), "C", "Temp", "estudio.txt")
        ' The log is expected to contain the IN clause built from the given id.
        dal.RibbonRemoveItems(New List(Of Integer) From {saveId})
        Assert.Contains("IN (" & saveId & ")", File.ReadAllText(logFile))
        dal.RibbonRemoveEmptyGroups(pageId)
        Assert.Empty(Ids(dal.GetPageConfiguration("Inicio", code), "ID"))
        Assert.Equal(pageId, dal.RibbonGetElementById(pageId).Id)
    End Sub

    ''' <summary>
    ''' Menu options carry an icon and optional file data as blobs. This test checks they survive
    ''' create, update and reads, alongside FindBy filters and delete.
    ''' </summary>
    <Fact>
    Public Sub MenuOption_CreateWithFileAndIconReadUpdateFindAndDelete()
        Dim dal As New CLS_FILE01(FreshWelravia())
        Dim code = Unique("F")
        Dim icon = Bytes(300, 1)
        Dim fileData = Bytes(5000, 2)
        Dim first = NewOption(code, "Facturas d'Or")
        first.Icon = icon
        first.FileData = fileData
        ' CreateMenuOption stores the first option with both blobs. The second goes through Insert
        ' with an icon and no file data.
        Dim id = dal.CreateMenuOption(first)
        Dim second = NewOption(code, "Notas")
        second.Icon = Bytes(20, 6)
        Dim secondId = dal.Insert(second)
        Assert.True(id > 0 AndAlso secondId > id)

        Dim back = dal.GetEntityObject(id, True)
        Assert.Equal(icon, back.Icon)
        Assert.Equal(fileData, back.FileData)
        Assert.Equal("Facturas d'Or", back.ShortDescription)
        Assert.Equal(New Date(2024, 3, 15, 9, 30, 5), back.CreationDate)
        Assert.Equal(New Date(2024, 2, 28, 23, 59, 59), back.FileDate)
        ' The second option's icon matches a freshly generated Bytes(20, 6), and its FileData
        ' reads back as Nothing.
        Assert.Equal(Bytes(20, 6), dal.GetEntityObject(secondId, True).Icon)
        Assert.Null(dal.GetEntityObject(secondId, True).FileData)

        back.LongDescription = "Pantalla de facturas"
        back.ModificationDate = New Date(2024, 12, 31, 18, 0, 0)
        back.Icon = Bytes(40, 3)
        back.FileData = Nothing
        Assert.Equal(id, dal.Update(back))
        Dim updated = dal.GetEntityObject(id, True)
        Assert.Equal("Pantalla de facturas", updated.LongDescription)
        Assert.Equal(New Date(2024, 12, 31, 18, 0, 0), updated.ModificationDate)
        Assert.Equal(Bytes(40, 3), updated.Icon)
        Assert.Equal(fileData, updated.FileData)

        ' FindBy by program code returns both options in id order.
        Assert.Equal({id, secondId}, dal.FindBy(New CLS_MenuOptionInfo With {.ProgramCode = code}, False).Select(Function(o) o.Id).ToArray())
        ' ShortDescription with an apostrophe, combined with ItemType, selects only the first
        ' option.
        Assert.Equal({id}, dal.FindBy(New CLS_MenuOptionInfo With {.ShortDescription = "Facturas d'Or", .ItemType = 1}, False).Select(Function(o) o.Id).ToArray())
        Assert.Equal(2, dal.GetOptionTable(True).Rows.Count)

        ' Delete affects one row, and the deleted id then reads back with Id 0. Update(Nothing)
        ' returns -1 rather than throwing.
        Assert.Equal(1, dal.Delete(back))
        Assert.Equal(0, dal.GetEntityObject(id, False).Id)
        Assert.Equal(-1, dal.Update(Nothing))
    End Sub

    ''' <summary>
    ''' Menus are stored as a parent/child tree keyed by identity ids. This test checks insert,
    ''' update, filtered search, lookups by program code and delete.
    ''' </summary>
    <Fact>
    Public Sub Menu_InsertReadUpdateFindAndExistProgramCode()
        Dim dal As New CLS_NIVMEN00(FreshWelravia())
        Dim parentId = dal.Insert(NewMenu(0, "Catálogos", "V100"))
        Dim clientsId = dal.Insert(NewMenu(parentId, "Clientes", "V10001"))
        Dim suppliersId = dal.Insert(NewMenu(parentId, "Proveedores d'Or", "V10002"))
        Assert.True(parentId > 0 AndAlso suppliersId > clientsId AndAlso clientsId > parentId)

        Dim suppliers = dal.GetEntityObject(suppliersId)
        Assert.Equal("Proveedores d'Or", suppliers.OptionName)
        Assert.Equal(parentId, suppliers.ParentId)
        Assert.True(suppliers.IsActive)
        suppliers.Description = "Alta de proveedores"
        suppliers.IsShortcut = True
        Assert.Equal(1, dal.Update(suppliers))
        Assert.True(dal.GetEntityObject(suppliersId).IsShortcut)

        ' FindBy on ParentId returns the two children in id order.
        Assert.Equal({clientsId, suppliersId}, dal.FindBy(New CLS_MenuInfo With {.ParentId = parentId}).Select(Function(m) m.Id).ToArray())
        Assert.Equal({suppliersId}, dal.FindBy(New CLS_MenuInfo With {.Description = "Alta%"}).Select(Function(m) m.Id).ToArray())
        ' An empty sample matches all three menus.
        Assert.Equal(3, dal.FindBy(New CLS_MenuInfo).Count)
        ' This overload takes a menu built with the same values and returns the id of the stored
        ' match.
        Assert.Equal(clientsId, dal.GetEntityObject(NewMenu(parentId, "Clientes", "V10001")))
        ' ExistProgramCode returns the matching menu's id, or 0 when no menu has that code.
        Assert.Equal(suppliersId, dal.ExistProgramCode("V10002"))
        Assert.Equal(0, dal.ExistProgramCode("V999"))
        Assert.Equal("V10001", dal.FindProgramCodeItem(clientsId))
        Assert.Null(dal.FindProgramCodeItem(0))

        Assert.Equal(1, dal.Delete(suppliers))
        Assert.Equal(0, dal.GetEntityObject(suppliersId).Id)
        ' Deleting a menu with no id throws a plain Exception.
        Assert.Throws(Of Exception)(Function() dal.Delete(New CLS_MenuInfo))
    End Sub

    ''' <summary>
    ''' CreateMenuItem adds a menu, an optional screen and permission rows for users. This test
    ''' checks codes, permissions by user level, all-or-nothing failure, joining a caller's
    ''' transaction, and the tree cleanups.
    ''' </summary>
    <Fact>
    Public Sub Menu_CreateMenuItemWithOptionAndPermissionsTreeAndCleanups()
        Dim cs = FreshWelravia()
        Dim dal As New CLS_NIVMEN00(cs)
        Dim users As New CLS_User()
        Dim tag = Unique("").ToUpper()
        ' Two level-1 users and one level-2 user share a unique tag, so the nivper00 counts below
        ' see only them.
        For Each u In {New CLS_UserInfo With {.Login = "a" & tag, .Initials = "A" & tag, .Level = 1},
                       New CLS_UserInfo With {.Login = "b" & tag, .Initials = "B" & tag, .Level = 1},
                       New CLS_UserInfo With {.Login = "c" & tag, .Initials = "C" & tag, .Level = 2}}
            users.Insert(u)
        Next

        Dim rootId = dal.CreateMenuItem(NewMenu(0, "Ventas", "V900"), Nothing)
        Dim screen = NewOption("V90001", "Facturas")
        screen.Icon = Bytes(64, 4)
        screen.FileData = Bytes(3000, 5)
        Dim invoicesId = dal.CreateMenuItem(NewMenu(rootId, "Facturas", "V90001"), screen)
        Dim notesId = dal.CreateMenuItem(NewMenu(rootId, "Notas", "V90002"), Nothing)
        Dim third = NewMenu(rootId, "Abonos", "V90003")
        Dim creditsId = dal.CreateMenuItem(third, Nothing)
        Assert.True(rootId > 0 AndAlso invoicesId > rootId AndAlso notesId > invoicesId AndAlso creditsId > notesId)
        ' The root item gets code "01". The child's stored code equals its program code.
        Assert.Equal("01", dal.GetEntityObject(rootId).Code)
        Assert.Equal("V90001", dal.GetEntityObject(invoicesId).Code)
        ' CreateMenuItem writes the assigned code back onto the menu object passed in.
        Assert.Equal("V90003", third.Code)
        ' GetOrderMenu gives the next child code for the root, one past the three children already
        ' created.
        Assert.Equal("V90004", dal.GetOrderMenu(rootId))

        ' Each level-1 user gets one nivper00 row per item, four in all, with both password
        ' columns filled. The level-2 user gets none.
        Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM nivper00 WHERE Coduse = N'A" & tag & "' AND Pwdper IS NOT NULL AND pwper2 IS NOT NULL", cs)))
        Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM nivper00 WHERE Coduse = N'B" & tag & "'", cs)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM nivper00 WHERE Coduse = N'C" & tag & "'", cs)))
        ' The screen is linked to its menu through MenuId and keeps both blobs.
        Dim saved = New CLS_FILE01(cs).FindBy(New CLS_MenuOptionInfo With {.MenuId = invoicesId}, True).Single()
        Assert.Equal(Bytes(64, 4), saved.Icon)
        Assert.Equal(Bytes(3000, 5), saved.FileData)
        ' A null menu returns 0 instead of throwing.
        Assert.Equal(0, dal.CreateMenuItem(Nothing, Nothing))
        ' A screen with no dates can't be written (year 1 is out of datetime's range): nothing of the item stays.
        Assert.Equal(0, dal.CreateMenuItem(NewMenu(rootId, "Roto", "V90009"), New CLS_MenuOptionInfo))
        ' The failed item left neither a menu with its program code nor any extra permission rows.
        Assert.Equal(0, dal.ExistProgramCode("V90009"))
        Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM nivper00 WHERE Coduse = N'A" & tag & "'", cs)))

        ' Inside the caller's shared transaction the item is the caller's to keep or roll back.
        Dim ambient = DataAccess.SqlHelper.GetCHKConnections(cs)
        Try
            ' Run on the shared connection and transaction, the new item is visible through that
            ' connection before any commit.
            Assert.True(dal.CreateMenuItem(NewMenu(rootId, "Caja", "V90005"), Nothing) > creditsId)
            Assert.Equal(1, CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM NIVMEN00 WHERE PrgMen = 'V90005'", ambient.Item1, ambient.Item2)))
            ambient.Item2.Rollback()
        Finally
            ' Closes the shared connection and clears SqlHelper.CHKConnections, so the slot no
            ' longer holds the closed connection.
            ambient.Item1.Close()
            DataAccess.SqlHelper.CHKConnections = Nothing
        End Try
        Assert.Equal(0, dal.ExistProgramCode("V90005"))

        ' The tree table lists the four surviving items in EstadoId order; the rolled-back item is
        ' absent.
        Dim tree = dal.GetTreeMenuTable()
        Assert.Equal({rootId, invoicesId, notesId, creditsId}, Ids(tree, "EstadoId"))

        ' Every row is marked with presentado = EstadoId before the RemoveMissingItem calls.
        DataAccess.SqlHelper.ExecuteNonQuery("UPDATE NIVMEN00 SET presentado = EstadoId", cs)
        ' Items not in the list are detached: credits was left out, so its ParentId becomes 0.
        dal.RemoveMissingItem(New List(Of Integer) From {rootId, invoicesId, notesId})
        Assert.Equal(0, dal.GetEntityObject(creditsId).ParentId)
        ' With a program-code pattern, only items matching "V9000%" and missing from the list are
        ' detached. Notes drops to 0, while invoices stays under the root.
        dal.RemoveMissingItem("V9000%", New List(Of Integer) From {invoicesId})
        Assert.Equal(0, dal.GetEntityObject(notesId).ParentId)
        Assert.Equal(rootId, dal.GetEntityObject(invoicesId).ParentId)

        ' Deletes the items whose program code matches "V9000%". The root's "V900" lacks the fifth
        ' character, so only the root remains.
        Assert.True(dal.DeleteSatelliteMenu("V9000%"))
        Assert.Equal({rootId}, Ids(dal.GetTreeMenuTable(), "EstadoId"))
    End Sub

    ''' <summary>
    ''' Permissions are saved per user initials, per position and per group. Group membership comes
    ''' from tbl_USUARIO and tbl_GROUP in the corporate database.
    ''' </summary>
    <Fact>
    Public Sub MenuPermitions_SaveForUserPositionAndGroupAndReadAll()
        Dim cs = FreshWelravia()
        Dim dal As New CLS_MenuPermitions(cs)
        Dim tag = Unique("").ToUpper()
        Dim initials = "U" & tag
        Dim group = "G" & tag
        Dim minetra = [GLOBAL].CONFIG_CORP.DbMinetraConnectionString
        ' Creates a group and a user in that group, both named with the test's tag.
        DataAccess.SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO tbl_GROUP (DESIGNACION) VALUES ('{0}') INSERT INTO tbl_USUARIO (LOGIN, INICIALES, GRUPO_USUARIO) VALUES ('u{1}', '{2}', '{0}')", group, tag, initials), minetra)

        Assert.True(dal.SaveMenuPermition(initials, 10, True))
        dal.SaveMenuPermition(initials, 11, False)
        dal.SaveMenuPermition("X" & tag, 15, True)
        dal.SavePositionMenuPermition("POS" & tag, 12, True)
        dal.SaveGroupMenuPermition(group, 13, True)
        dal.SaveGroupMenuPermition("OTRO" & tag, 14, True)

        Dim all = dal.GetAllUserPermitions(initials, "POS" & tag, "OTRO" & tag)
        Assert.Equal({10, 11, 12, 13}, Ids(all, "MENU_LOAD_ID"))
        ' Row 1 is menu 11, which was saved with permission False.
        Assert.False(CBool(all.Rows(1)("PERMISION")))
        Assert.Equal({12, 14}, Ids(dal.GetAllUserPermitions("", "POS" & tag, "OTRO" & tag), "MENU_LOAD_ID"))
        ' Spaces around the initials are ignored.
        Assert.Equal({10, 11}, Ids(dal.GetMenuPermitionsByUser(" " & initials & " "), "MENU_LOAD_ID"))
        DataAccess.SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO tbl_USUARIO (LOGIN, INICIALES) VALUES ('x{0}', 'X{0}')", tag), minetra)
        Assert.Equal({15, 12}, Ids(dal.GetAllUserPermitions("X" & tag, "POS" & tag, group), "MENU_LOAD_ID"))

        ' With no menus in the fresh database, activation returns False.
        Assert.False(dal.ActivateMenuForUser("Z" & tag))
        Dim menus As New CLS_NIVMEN00(cs)
        Dim first = menus.Insert(NewMenu(0, "Inicio", "V001"))
        Dim second = menus.Insert(NewMenu(first, "Consultas", "V002"))
        Dim inactive = NewMenu(first, "Baja", "V003")
        inactive.IsActive = False
        menus.Insert(inactive)
        Assert.True(dal.ActivateMenuForUser("Z" & tag))
        ' Activation grants the two active menus only; the inactive one is left out.
        Assert.Equal({first, second}, Ids(dal.GetMenuPermitionsByUser("Z" & tag), "MENU_LOAD_ID"))
    End Sub

End Class
