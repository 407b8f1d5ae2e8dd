Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects
Imports LORVAVEX.PROCNASA
Imports Xunit

' issue 9
''' <summary>Welravia/: configuration, product version, module and session variables, option types, task lists.</summary>
<Collection("StandIn")>
Public Class WelraviaConfigTests
    Private ReadOnly Db As StandInFixture

    Public Sub New(fixture As StandInFixture)
        Db = fixture
    End Sub

    ''' <summary>A fresh Welravia database, for the classes that read the first row of a table.</summary>
    Private Function NewWelraviaDatabase(name As String) As String
        Return Db.CreateDatabase(name & Guid.NewGuid().ToString("N").Substring(0, 8), ModGlobal.WelraviaCreateDatabaseScript)
    End Function

    <Fact>
    Public Sub J34_ProductInfo_InsertsReadsAndUpdatesTheVersion()
        Dim dal As New Welravia.DataLayer.CLS_ProductInfo With {.ConnectionString = NewWelraviaDatabase("WelVer")}
        Assert.Equal(String.Empty, dal.GetEntityObject().WelraviaVersion)

        Dim id = dal.Insert(New Welravia.EntityObjects.CLS_ProductInfo With {.WelraviaVersion = "4.2.0"})
        Assert.True(id > 0)
        Dim version = dal.GetEntityObject()
        Assert.Equal(CLng(id), version.Id)
        Assert.Equal("4.2.0", version.WelraviaVersion)

        version.WelraviaVersion = "4.3.1 'beta'"
        dal.Update(version)
        Assert.Equal("4.3.1 'beta'", dal.GetEntityObject().WelraviaVersion)

        Dim ex = Assert.Throws(Of Exception)(Function() dal.Insert(Nothing))
        Assert.Contains("No pudo determinarse", ex.Message)
    End Sub

    <Fact>
    Public Sub J35_ModuleVariables_InsertUpdateFindByAndDelete()
        Dim created = New Date(2024, 3, 12, 10, 30, 0)
        Dim rate As New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9", .VariableName = "RATE", .Description = "Tasa", .Type = "N", .CreateDate = created, .Mode = "A"}
        Dim name As New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9", .VariableName = "NAME", .Description = "Cliente's", .Type = "T", .CreateDate = created, .Mode = "A"}
        Dim dal As New CLS_ModuleVariablesDAL(New CLS_ModuleVariablesInfo)
        Assert.NotEqual(-1, dal.Insert(rate))
        Assert.NotEqual(-1, dal.Insert(name))
        Assert.Equal(-1, dal.Insert(rate))

        rate.Description = "Tasa diaria"
        Assert.NotEqual(-1, dal.Update(rate))
        Dim loaded As New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9", .VariableName = "RATE"}
        Dim reader As New CLS_ModuleVariablesDAL(loaded)
        Assert.Equal("Tasa diaria", loaded.Description)
        Assert.Equal(created, loaded.CreateDate)

        Assert.Equal(2, dal.findBy(New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9"}).Length)
        Dim byType = dal.findBy(New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9", .Type = "T"})
        Assert.Equal("Cliente's", byType.Single().Description)

        Assert.NotEqual(-1, dal.Delete(name))
        Assert.Equal("RATE", dal.findBy(New CLS_ModuleVariablesInfo With {.ModuleName = "SALES9"}).Single().VariableName)
        Assert.Null(dal.findBy(Nothing))
    End Sub

    <Fact>
    Public Sub J36_TaskListSteps_AddReadUpdateAndClear()
        Dim det As New CLS_TASKLIST_DET()
        For i = 1 To 3
            det.Insert(New CLS_TaskItemInfo With {.TaskListId = 9036, .ItemId = i, .ItemOrder = i, .ItemDescription = "Paso " & i,
                       .ItemTypeId = 2, .ItemParam = "x='" & i & "'", .NextItemSucc = i + 1, .EnabledStatus = 1})
        Next

        Dim second = det.GetTaskListItem(9036, 2)
        Assert.Equal("Paso 2", second.ItemDescription)
        Assert.Equal("x='2'", second.ItemParam)
        Assert.Equal(3, second.NextItemSucc)

        second.ItemDescription = "Paso dos"
        second.ExecutionStatus = 1
        det.Update(second)
        Assert.Equal("Paso dos", det.GetTaskListItem(9036, 2).ItemDescription)
        Assert.Equal(3, det.FindBy(New CLS_TaskItemInfo With {.TaskListId = 9036}).Count)
        Assert.Equal(2, det.FindBy(New CLS_TaskItemInfo With {.TaskListId = 9036, .ExecutionStatus = 1}).Single().ItemOrder)

        Assert.True(det.ClearItems(9036))
        Assert.Null(det.FindBy(New CLS_TaskItemInfo With {.TaskListId = 9036}))
        Assert.Null(det.GetTaskListItem(9036, 99))
    End Sub

    <Fact>
    Public Sub J37_Config99_InsertGetUpdateTrainingOptionTypeAndCorporateCopy()
        Dim cfg As New CLS_CONFIG99 With {.ConnectionString = NewWelraviaDatabase("WelCfg")}
        Dim logo As Byte() = {137, 80, 78, 71, 0, 255}
        Assert.Equal(1, cfg.Insert(New CLS_WelraviaConfigurationInfo With {
            .ClientName = "Hotel Sol", .SmtpServer = "smtp.example.org", .SmtpPort = 587, .SmtpLogin = "avisos", .SmtpPass = "pw",
            .SmtpSSL = True, .AdministratorEmail = "admin@example.org", .BackupNotification = True, .BackupNotificationDays = 3,
            .BackupFrecuency = 7, .LogoFileName = "logo.png", .LogoFileData = logo, .OptionTypeId = 1, .IsTraining = True, .UserName = "ADM"}))

        Dim config = cfg.GetConfig()
        Assert.True(config.Id > 0)
        Assert.Equal("Hotel Sol", config.ClientName)
        Assert.True(config.SmtpSSL)
        Assert.False(config.IsProxy)
        Assert.True(config.IsTraining)
        Assert.True(config.BackupNotification)
        Assert.Equal(7, config.BackupFrecuency)
        Assert.Equal(587, config.SmtpPort)
        Assert.Equal(logo, cfg.GetLogoFileData())

        config.ClientAddress = "Av. Central 1"
        config.SmtpSSL = False
        Assert.Equal(1, cfg.Update(config))
        Assert.Equal(0, cfg.Update(New CLS_WelraviaConfigurationInfo With {.Id = config.Id + 100}))
        Assert.Equal(config.Id, cfg.GetConfig("NADIE").Id)
        Dim updated = cfg.GetConfig("ADM")
        Assert.Equal("Av. Central 1", updated.ClientAddress)
        Assert.False(updated.SmtpSSL)
        Assert.Equal(logo, cfg.GetLogoFileData())

        Assert.True(cfg.UpdateTrainingProject(42))
        Dim production = cfg.GetConfig()
        Assert.False(production.IsTraining)
        Assert.Equal(42, production.LastProductionProjectId)

        Assert.Equal(1, cfg.UpdateOptionTypeId())
        Assert.Equal(2, cfg.GetOptionType())

        Dim corp As New CLS_CONFIG99 With {.ConnectionString = [GLOBAL].CONFIG_CORP.DbMinetraConnectionString}
        corp.Insert(New CLS_WelraviaConfigurationInfo With {.SmtpServer = "smtp.corp.example", .SmtpPass = BusinessLayer.CLS_Encryption.Encrypt("s3cret"),
                    .IsProxy = True, .ProxyServer = "proxy.corp", .ProxyPort = 8080, .ProxyPass = BusinessLayer.CLS_Encryption.Encrypt("px")})
        Dim corporate = cfg.GetConfigDbMinetra()
        Assert.Equal("smtp.corp.example", corporate.SmtpServer)
        Assert.Equal("s3cret", corporate.SmtpPass)
        Assert.True(corporate.IsProxy)
        Assert.Equal("px", corporate.ProxyPass)
        Assert.Equal(String.Empty, corporate.ClientName)
    End Sub

    <Fact>
    Public Sub J40_SessionVariables_InsertReadUpdateAndDelete()
        Dim box As New CLS_SESS_VARS_CAT With {.Module_Name = "POS9", .Var_Name = "CAJA", .Var_Desc = "Caja d'Or", .Var_Type = "S", .Create_Date = New Date(2024, 3, 12), .Var_Mode = "R"}
        Dim shift As New CLS_SESS_VARS_CAT With {.Module_Name = "POS9", .Var_Name = "TURNO", .Var_Desc = "Turno", .Var_Type = "N", .Var_Mode = "W"}
        Assert.NotEqual(-1, box.Insert())
        Assert.NotEqual(-1, shift.Insert())

        Dim read As New CLS_SESS_VARS_CAT("POS9", "CAJA")
        Assert.Equal("Caja d'Or", read.Var_Desc)
        Assert.Equal(New Date(2024, 3, 12), read.Create_Date)
        read.Var_Desc = "Caja principal"
        Assert.NotEqual(-1, read.Update())
        Assert.Equal("Caja principal", New CLS_SESS_VARS_CAT("POS9", "CAJA").Var_Desc)
        Assert.Equal("W", New CLS_SESS_VARS_CAT("POS9", "TURNO").Var_Mode)

        Assert.NotEqual(-1, read.Delete())
        Assert.Equal(String.Empty, New CLS_SESS_VARS_CAT("POS9", "CAJA").Var_Name)
        Assert.Equal("TURNO", New CLS_SESS_VARS_CAT("POS9", "TURNO").Var_Name)
    End Sub

    <Fact>
    Public Sub J44_TaskLists_InsertReadUpdateFindAndDelete()
        Dim hdr As New CLS_TASKLIST_HDR()
        Dim closing = hdr.Insert(New CLS_TaskListInfo With {.Code = "TL9A", .Name = "Cierre diario", .Description = "Cierre", .EnabledStatus = True, .CreationUser = "ADM", .CurrentStep = 1})
        Dim backup = hdr.Insert(New CLS_TaskListInfo With {.Code = "TL9B", .Name = "Respaldo", .Description = "Copia", .CreationUser = "ADM", .IsSilenceMode = True})
        Assert.True(closing > 0)
        Assert.True(backup > closing)

        Dim list = hdr.GetTaskList(closing)
        Assert.Equal("Cierre diario", list.Name)
        Assert.True(list.EnabledStatus)
        Assert.False(list.IsSilenceMode)
        Assert.Equal(Today, list.CreationDate.Date)

        list.Description = "Cierre del dia's"
        list.CurrentStep = 2
        Assert.Equal(1, hdr.Update(list))
        Assert.Equal(backup, hdr.FindBy(New CLS_TaskListInfo With {.Code = "TL9B"}).Single().Id)
        Dim byName = hdr.FindBy(New CLS_TaskListInfo With {.Name = "Cierre diario"}).Single()
        Assert.Equal("Cierre del dia's", byName.Description)
        Assert.Equal(2, byName.CurrentStep)
        Assert.True(hdr.FindBy(New CLS_TaskListInfo With {.CreationUser = "ADM", .Code = "TL9B", .Id = backup}).Single().IsSilenceMode)
        Assert.Equal(closing, hdr.SimpleHelp_FindBy(New CLS_TaskListInfo With {.Name = "Cierre diario", .CurrentStep = 2}).Single().Id)
        Assert.Equal({"TaskList_id", "TaskList_Code", "TaskList_Name", "TaskList_Description"},
                     hdr.GetSimpleHelpTable().Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())

        Assert.Equal("Respaldo", hdr.GetTaskListName(backup))
        Assert.Equal(backup, hdr.GetTaskListId("Respaldo"))

        Assert.Equal(1, hdr.Delete(closing))
        Assert.Null(hdr.GetTaskList(closing))
        Assert.Equal(0, hdr.Delete(closing))
        Dim ex = Assert.Throws(Of Exception)(Function() hdr.Insert(Nothing))
        Assert.Contains("nulo", ex.Message)
    End Sub

    <Fact>
    Public Sub J45_TaskListLog_LogsARunAndFindsItByTaskListAndDate()
        Dim signedIn = [GLOBAL].gUsuario
        [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "admin", .Iniciales = "ADM"}
        Try
        Dim run = New Date(2024, 3, 12, 8, 15, 0)
        For i = 1 To 3
            Assert.NotEqual(-1, New CLS_TASKLIST_LOG With {.TaskList_id = 9045, .TaskList_Name = "Cierre", .Item_Id = i, .Item_Order = i,
                            .Item_Desc = "Paso " & i, .Event_Type = 4 - i, .Event_Date = run, .Event_Desc = "Paso's ok", .Event_Result = 1}.Insert())
        Next

        Dim found = CLS_TASKLIST_LOG.findBy(New CLS_TASKLIST_LOG With {.TaskList_id = 9045, .Event_Date = run})
        Assert.Equal({"Paso 3", "Paso 2", "Paso 1"}, found.Select(Function(l) l.Item_Desc).ToArray())
        Assert.Equal({1, 2, 3}, found.Select(Function(l) l.Event_Type).ToArray())
        Assert.All(found, Sub(l)
                              Assert.Equal(run, l.Event_Date)
                              Assert.Equal("ADM", l.Event_User)
                              Assert.Equal("Paso's ok", l.Event_Desc)
                          End Sub)
        Assert.Equal("Cierre", New CLS_TASKLIST_LOG(9045, run).TaskList_Name)
        Assert.Null(CLS_TASKLIST_LOG.findBy(New CLS_TASKLIST_LOG With {.TaskList_id = 9045, .Event_Date = run.AddDays(1)}))
        Finally
            [GLOBAL].gUsuario = signedIn
        End Try
    End Sub

    <Fact>
    Public Sub J46_OptionTypes_InsertReadUpdateGetIdAndDelete()
        Dim exec As New CLS_EXEC02()
        Dim report = exec.Insert(New CLS_OptionTypeInfo With {.OptionType = "Reporte9", .Path = "C:\Apps\reporte.exe", .Icon = "rep.ico"})
        Dim query = exec.Insert(New CLS_OptionTypeInfo With {.OptionType = "Consulta9", .Path = "C:\Apps\consulta.exe", .Icon = "con.ico"})
        Assert.True(query > report)
        Assert.Equal("C:\Apps\reporte.exe", exec.GetEntityObject(report).Path)

        Dim option2 = exec.GetEntityObject("Consulta9")
        Assert.Equal(query, option2.Id)
        option2.Path = "D:\Men's\consulta.exe"
        exec.Update(option2)
        Assert.Equal("D:\Men's\consulta.exe", exec.GetEntityObject(query).Path)
        Assert.Equal(query, exec.GetId("Consulta9"))

        exec.Delete(option2)
        Assert.Equal(0, exec.GetEntityObject(query).Id)
        Assert.Equal("Reporte9", exec.GetEntityObject(report).OptionType)
    End Sub

End Class
