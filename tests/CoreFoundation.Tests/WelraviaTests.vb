Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects
Imports LORVAVEX.PROCNASA
Imports Xunit

' issue 10
''' <summary>Welravia/DataLayer: menus, menu options and their files, menu permissions, ribbon (J38, J39, J41-J43).</summary>
<Collection("StandIn")>
Public Class WelraviaMenuTests
    Private ReadOnly Db As StandInFixture

    Public Sub New(fixture As StandInFixture)
        Db = fixture
    End Sub

    Private Shared Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 6)
    End Function

    Private Function FreshWelravia() As String
        Return Db.CreateDatabase(Unique("Welravia"), ModGlobal.WelraviaCreateDatabaseScript)
    End Function

    Private Shared Function Scalar(sql As String, cs As String) As Object
        Return DataAccess.SqlHelper.ExecuteScalar(sql, cs)
    End Function

    Private Shared Function Bytes(count As Integer, seed As Integer) As Byte()
        Dim data(count - 1) As Byte
        Call New Random(seed).NextBytes(data)
        Return data
    End Function

    Private Shared Function NewOption(code As String, description As String) As CLS_MenuOptionInfo
        Return New CLS_MenuOptionInfo With {.MenuId = 7, .ItemType = 1, .FileFullPath = "C:\Pantallas\" & code & ".exe", .ShortDescription = description,
            .LongDescription = "Pantalla de " & description, .Parameters = "/modo:1", .CreationDate = New Date(2024, 3, 15, 9, 30, 5),
            .ModificationDate = New Date(2024, 3, 16, 10, 0, 0), .CreationUser = "ANA", .ModificationUser = "BET",
            .FileDate = New Date(2024, 2, 28, 23, 59, 59), .FileSize = 5000, .UrlDocumentation = "http://ayuda/" & code, .ProgramCode = code}
    End Function

    Private Shared Function NewMenu(parentId As Integer, name As String, programCode As String) As CLS_MenuInfo
        Return New CLS_MenuInfo With {.ParentId = parentId, .OptionName = name, .Description = "Menú " & name, .IsActive = True,
            .SystemId = 1, .Permit = 1, .ProgramCode = programCode}
    End Function

    Private Shared Function Ids(table As DataTable, column As String) As Integer()
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r(column))).ToArray()
    End Function

    ' J38
    <Fact>
    Public Sub J38_Ribbon_PageGroupItemsUpdateReadAndRemove()
        Dim cs = FreshWelravia()
        Dim dal As New CLS_RibbonConfiguration() With {.ConnectionString = cs}
        Dim code = Unique("P")
        Dim optionId = New CLS_FILE01(cs).Insert(NewOption(code, "Abrir"))
        Dim pageId = dal.InsertParent(New CLS_RibbonConfigurationInfo With {.ParentId = 0, .Descripcion = "Inicio", .Order = 1, .ItemType = 0, .ProgramCode = code})
        Dim groupId = dal.InsertParent(New CLS_RibbonConfigurationInfo With {.ParentId = pageId, .Descripcion = "Archivo", .Order = 1, .ItemType = 1, .ProgramCode = code})
        Dim openId = dal.InsertChild(New CLS_RibbonConfigurationInfo With {.ParentId = groupId, .Descripcion = "Abrir", .MenuOptionId = optionId, .Order = 2, .ItemType = 2, .ProgramCode = code})
        Dim saveId = dal.InsertChild(New CLS_RibbonConfigurationInfo With {.ParentId = groupId, .Descripcion = "Guardar d'Or", .MenuOptionId = 12, .Order = 3, .ItemType = 2, .ProgramCode = code})
        Assert.True(pageId > 0 AndAlso groupId > pageId AndAlso saveId > openId AndAlso openId > groupId)
        Assert.True(dal.PageAlreadyExists("Inicio"))
        Assert.False(dal.PageAlreadyExists("Archivo"))

        Dim open = dal.RibbonGetElementById(openId)
        open.Descripcion = "Abrir archivo"
        open.Order = 4
        Assert.Equal(openId, dal.UpdateChild(open))
        Assert.Equal("Abrir archivo", dal.RibbonGetElementById(openId).Descripcion)

        Dim page As DataTable = dal.GetPageConfiguration("Inicio", code)
        Assert.Equal({groupId, saveId, openId}, Ids(page, "ID"))
        Assert.Equal("Guardar d'Or", page.Rows(1)("Descripcion"))
        Assert.Empty(Ids(dal.GetPageConfiguration("Inicio", "otro"), "ID"))
        Assert.Equal(saveId, dal.GetOptionMenu(12, code))
        Assert.Equal(openId, dal.GetOptionMenu(optionId, code))
        Assert.Equal(code, dal.FindProgramCodeItem(saveId))
        Assert.Null(dal.FindProgramCodeItem(0))

        dal.RibbonRemoveItems(code, New List(Of Integer) From {openId, saveId})
        dal.RibbonRemoveEmptyGroups(pageId)
        Assert.Equal({groupId, saveId}, Ids(dal.GetPageConfiguration("Inicio", code), "ID"))
        Dim logFile = Path.Combine(Path.GetTempPath(), "C", "Temp", "estudio.txt")
        dal.RibbonRemoveItems(New List(Of Integer) From {saveId})
        Assert.Contains("IN (" & saveId & ")", File.ReadAllText(logFile))
        dal.RibbonRemoveEmptyGroups(pageId)
        Assert.Empty(Ids(dal.GetPageConfiguration("Inicio", code), "ID"))
        Assert.Equal(pageId, dal.RibbonGetElementById(pageId).Id)
    End Sub

    ' J39
    <Fact>
    Public Sub J39_MenuOption_CreateWithFileAndIconReadUpdateFindAndDelete()
        Dim dal As New CLS_FILE01(FreshWelravia())
        Dim code = Unique("F")
        Dim icon = Bytes(300, 1)
        Dim fileData = Bytes(5000, 2)
        Dim first = NewOption(code, "Facturas d'Or")
        first.Icon = icon
        first.FileData = fileData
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

        Assert.Equal({id, secondId}, dal.FindBy(New CLS_MenuOptionInfo With {.ProgramCode = code}, False).Select(Function(o) o.Id).ToArray())
        Assert.Equal({id}, dal.FindBy(New CLS_MenuOptionInfo With {.ShortDescription = "Facturas d'Or", .ItemType = 1}, False).Select(Function(o) o.Id).ToArray())
        Assert.Equal(2, dal.GetOptionTable(True).Rows.Count)

        Assert.Equal(1, dal.Delete(back))
        Assert.Equal(0, dal.GetEntityObject(id, False).Id)
        Assert.Equal(-1, dal.Update(Nothing))
    End Sub

    ' J41
    <Fact>
    Public Sub J41_Menu_InsertReadUpdateFindAndExistProgramCode()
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

        Assert.Equal({clientsId, suppliersId}, dal.FindBy(New CLS_MenuInfo With {.ParentId = parentId}).Select(Function(m) m.Id).ToArray())
        Assert.Equal({suppliersId}, dal.FindBy(New CLS_MenuInfo With {.Description = "Alta%"}).Select(Function(m) m.Id).ToArray())
        Assert.Equal(3, dal.FindBy(New CLS_MenuInfo).Count)
        Assert.Equal(clientsId, dal.GetEntityObject(NewMenu(parentId, "Clientes", "V10001")))
        Assert.Equal(suppliersId, dal.ExistProgramCode("V10002"))
        Assert.Equal(0, dal.ExistProgramCode("V999"))
        Assert.Equal("V10001", dal.FindProgramCodeItem(clientsId))
        Assert.Null(dal.FindProgramCodeItem(0))

        Assert.Equal(1, dal.Delete(suppliers))
        Assert.Equal(0, dal.GetEntityObject(suppliersId).Id)
        Assert.Throws(Of Exception)(Function() dal.Delete(New CLS_MenuInfo))
    End Sub

    ' J42
    <Fact>
    Public Sub J42_Menu_CreateMenuItemWithOptionAndPermissionsTreeAndCleanups()
        Dim cs = FreshWelravia()
        Dim dal As New CLS_NIVMEN00(cs)
        Dim users As New CLS_User()
        Dim tag = Unique("").ToUpper()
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
        Assert.Equal("01", dal.GetEntityObject(rootId).Code)
        Assert.Equal("V90001", dal.GetEntityObject(invoicesId).Code)
        Assert.Equal("V90003", third.Code)
        Assert.Equal("V90004", dal.GetOrderMenu(rootId))

        Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM nivper00 WHERE Coduse = N'A" & tag & "' AND Pwdper IS NOT NULL AND pwper2 IS NOT NULL", cs)))
        Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM nivper00 WHERE Coduse = N'B" & tag & "'", cs)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM nivper00 WHERE Coduse = N'C" & tag & "'", cs)))
        Dim saved = New CLS_FILE01(cs).FindBy(New CLS_MenuOptionInfo With {.MenuId = invoicesId}, True).Single()
        Assert.Equal(Bytes(64, 4), saved.Icon)
        Assert.Equal(Bytes(3000, 5), saved.FileData)
        Assert.Equal(0, dal.CreateMenuItem(Nothing, Nothing))
        ' A screen with no dates can't be written (year 1 is out of datetime's range): nothing of the item stays.
        Assert.Equal(0, dal.CreateMenuItem(NewMenu(rootId, "Roto", "V90009"), New CLS_MenuOptionInfo))
        Assert.Equal(0, dal.ExistProgramCode("V90009"))
        Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM nivper00 WHERE Coduse = N'A" & tag & "'", cs)))

        ' Inside the caller's shared transaction the item is the caller's to keep or roll back.
        Dim ambient = DataAccess.SqlHelper.GetCHKConnections(cs)
        Try
            Assert.True(dal.CreateMenuItem(NewMenu(rootId, "Caja", "V90005"), Nothing) > creditsId)
            Assert.Equal(1, CInt(DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM NIVMEN00 WHERE PrgMen = 'V90005'", ambient.Item1, ambient.Item2)))
            ambient.Item2.Rollback()
        Finally
            ambient.Item1.Close()
            DataAccess.SqlHelper.CHKConnections = Nothing
        End Try
        Assert.Equal(0, dal.ExistProgramCode("V90005"))

        Dim tree = dal.GetTreeMenuTable()
        Assert.Equal({rootId, invoicesId, notesId, creditsId}, Ids(tree, "EstadoId"))

        DataAccess.SqlHelper.ExecuteNonQuery("UPDATE NIVMEN00 SET presentado = EstadoId", cs)
        dal.RemoveMissingItem(New List(Of Integer) From {rootId, invoicesId, notesId})
        Assert.Equal(0, dal.GetEntityObject(creditsId).ParentId)
        dal.RemoveMissingItem("V9000%", New List(Of Integer) From {invoicesId})
        Assert.Equal(0, dal.GetEntityObject(notesId).ParentId)
        Assert.Equal(rootId, dal.GetEntityObject(invoicesId).ParentId)

        Assert.True(dal.DeleteSatelliteMenu("V9000%"))
        Assert.Equal({rootId}, Ids(dal.GetTreeMenuTable(), "EstadoId"))
    End Sub

    ' J43
    <Fact>
    Public Sub J43_MenuPermitions_SaveForUserPositionAndGroupAndReadAll()
        Dim cs = FreshWelravia()
        Dim dal As New CLS_MenuPermitions(cs)
        Dim tag = Unique("").ToUpper()
        Dim initials = "U" & tag
        Dim group = "G" & tag
        Dim minetra = [GLOBAL].CONFIG_CORP.DbMinetraConnectionString
        DataAccess.SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO tbl_GROUP (DESIGNACION) VALUES ('{0}') INSERT INTO tbl_USUARIO (LOGIN, INICIALES, GRUPO_USUARIO) VALUES ('u{1}', '{2}', '{0}')", group, tag, initials), minetra)

        Assert.True(dal.SaveMenuPermition(initials, 10, True))
        dal.SaveMenuPermition(initials, 11, False)
        dal.SaveMenuPermition("X" & tag, 15, True)
        dal.SavePositionMenuPermition("POS" & tag, 12, True)
        dal.SaveGroupMenuPermition(group, 13, True)
        dal.SaveGroupMenuPermition("OTRO" & tag, 14, True)

        Dim all = dal.GetAllUserPermitions(initials, "POS" & tag, "OTRO" & tag)
        Assert.Equal({10, 11, 12, 13}, Ids(all, "MENU_LOAD_ID"))
        Assert.False(CBool(all.Rows(1)("PERMISION")))
        Assert.Equal({12, 14}, Ids(dal.GetAllUserPermitions("", "POS" & tag, "OTRO" & tag), "MENU_LOAD_ID"))
        Assert.Equal({10, 11}, Ids(dal.GetMenuPermitionsByUser(" " & initials & " "), "MENU_LOAD_ID"))
        DataAccess.SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO tbl_USUARIO (LOGIN, INICIALES) VALUES ('x{0}', 'X{0}')", tag), minetra)
        Assert.Equal({15, 12}, Ids(dal.GetAllUserPermitions("X" & tag, "POS" & tag, group), "MENU_LOAD_ID"))

        Assert.False(dal.ActivateMenuForUser("Z" & tag))
        Dim menus As New CLS_NIVMEN00(cs)
        Dim first = menus.Insert(NewMenu(0, "Inicio", "V001"))
        Dim second = menus.Insert(NewMenu(first, "Consultas", "V002"))
        Dim inactive = NewMenu(first, "Baja", "V003")
        inactive.IsActive = False
        menus.Insert(inactive)
        Assert.True(dal.ActivateMenuForUser("Z" & tag))
        Assert.Equal({first, second}, Ids(dal.GetMenuPermitionsByUser("Z" & tag), "MENU_LOAD_ID"))
    End Sub

End Class
