Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>eBOOK/DataLayer/InternalBooks: classes whose rows live in the internal books of the create script.</summary>
<Collection("StandIn")>
Public Class InternalBooksTests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    ' J114
    <Fact>
    Public Sub BookSpecialEvent_InsertsReadsUpdatesSearchesAndDeletesEvents()
        Dim first As New BookSpecialEventInfo With {.BookId = 114, .ViewId = 1, .EventTypeId = 2, .xBookDelegateName = "Libro.AlGuardar", .InParameters = "folio", .OutParameters = "total"}
        Dim second As New BookSpecialEventInfo With {.BookId = 114, .ViewId = 1, .EventTypeId = 3, .xBookDelegateName = "O'Brien.AlAbrir"}
        Dim firstId As Integer = CLS_BookSpecialEvent.Insert(first)
        Dim secondId As Integer = CLS_BookSpecialEvent.Insert(second)
        Assert.Equal(firstId + 1, secondId)

        Dim read As BookSpecialEventInfo = CLS_BookSpecialEvent.GetEntityObject(firstId)
        Assert.Equal({114, 1, 2}, {read.BookId, read.ViewId, read.EventTypeId})
        Assert.Equal({"Libro.AlGuardar", "folio", "total"}, {read.xBookDelegateName, read.InParameters, read.OutParameters})

        read.EventTypeId = 4
        read.InParameters = "no se escribe"
        Assert.Equal(1L, CLS_BookSpecialEvent.Update(read))
        Dim updated As BookSpecialEventInfo = CLS_BookSpecialEvent.GetEntityObject(firstId)
        Assert.Equal(4, updated.EventTypeId)
        Assert.Equal("folio", updated.InParameters)

        Assert.Equal({firstId, secondId}, CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.BookId = 114}).Select(Function(e) e.Id).OrderBy(Function(i) i).ToArray())
        Assert.Equal(secondId, Assert.Single(CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.xBookDelegateName = "O'Brien.AlAbrir"})).Id)

        Using connection As New SqlConnection([GLOBAL].CONFIG.SystemConnectionString),
              command As New SqlCommand("DELETE FROM " & Functions.GetHeaderTableName(CLS_BookSpecialEvent.BookName) & " WHERE num_doc = @Id", connection)
            command.Parameters.AddWithValue("@Id", secondId)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
        Assert.Null(CLS_BookSpecialEvent.GetEntityObject(secondId))
        Assert.Equal(String.Empty, Functions.GetHeaderTableName("iNoSuchBook"))
    End Sub

    <Fact>
    Public Sub BookSpecialEvent_FindByWithNoMatch_IsNothing_AndUpdateOfAMissingEvent_WritesNoRow()
        Assert.Null(CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.BookId = 115}))
        Assert.Equal(0L, CLS_BookSpecialEvent.Update(New BookSpecialEventInfo With {.Id = 999999, .BookId = 115}))
        Assert.Null(CLS_BookSpecialEvent.FindBy(New BookSpecialEventInfo With {.BookId = 115}))
    End Sub

End Class

' issue 17: InternalBooks II (workflow steps, posting configurations, parameters, satellite products,
' schedules, traffic lights, template filters and pages, SQL triggers, file layouts).
<Collection("StandIn")>
Public Class InternalBooksIITests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    ''' <summary>Book fields from name/value pairs: text as Texto, anything else as Numero.</summary>
    Private Shared Function BookFields(ParamArray pairs As Object()) As List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
        Dim list As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
        For k = 0 To pairs.Length - 1 Step 2
            list.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(CStr(pairs(k)), pairs(k + 1), If(TypeOf pairs(k + 1) Is String, ModEnums.FieldType.Texto, ModEnums.FieldType.Numero)))
        Next
        Return list
    End Function

    Private Shared Function SystemScalar(ByVal Sql As String) As Object
        Return DataAccess.SqlHelper.ExecuteScalar(Sql, [GLOBAL].CONFIG.SystemConnectionString)
    End Function

    ' J147-J149
    <Fact>
    Public Sub ELayout_OneLayoutWithTwoFieldsAndAValidation_ReadBackThroughAllThree()
        Dim layouts As New CLS_eLayoutConfig_DAL()
        Dim fields As New CLS_eLayoutFieldConfig_DAL()
        Dim validations As New CLS_eLayoutFieldValidation_DAL()
        Dim layoutId As Integer = layouts.Insert(New CLS_eLayoutConfig_Info With {.Name = "Nomina", .Description = "Layout de nomina", .FileExtention = "csv", .SeparationType = 1, .Separator = ",", .EndLine = "CRLF", .DecimalSeparator = "."})
        Dim otherLayoutId As Integer = layouts.Insert(New CLS_eLayoutConfig_Info With {.Name = "Bancos", .SeparationType = 2})
        Assert.NotEqual(layoutId, otherLayoutId)
        Dim rfcId As Integer = fields.Insert(New CLS_eLayoutFieldConfig_Info With {.eLayoutBookConfigId = layoutId, .FieldName = "RFC", .ValueIndex = 1, .ValueLenght = 13, .IsMandatory = True})
        Dim amountId As Integer = fields.Insert(New CLS_eLayoutFieldConfig_Info With {.eLayoutBookConfigId = layoutId, .FieldName = "Importe", .ValueIndex = 2, .ValueLenght = 12})
        Dim validationId As Integer = validations.Insert(New CLS_eLayoutFieldValidation_Info With {.eLayoutFieldConfigId = rfcId, .LevelRisk = 2.5, .MessageAlert = "RFC invalido", .ComparatorType = 3, .ComparatorValue = "13", .Regex = "^[A-Z]{4}\d{6}"})

        Dim layout As CLS_eLayoutConfig_Info = layouts.GetEntityObject(layoutId)
        Assert.Equal({"Nomina", "csv", ",", "CRLF", "."}, {layout.Name, layout.FileExtention, layout.Separator, layout.EndLine, layout.DecimalSeparator})
        Assert.Equal(1, layout.SeparationType)
        Dim rfc As CLS_eLayoutFieldConfig_Info = fields.GetEntityObject(rfcId)
        Assert.Equal({layoutId, 1, 13}, {rfc.eLayoutBookConfigId, rfc.ValueIndex, rfc.ValueLenght})
        Assert.True(rfc.IsMandatory)
        Assert.False(fields.GetEntityObject(amountId).IsMandatory)
        Dim validation As CLS_eLayoutFieldValidation_Info = validations.GetEntityObject(validationId)
        Assert.Equal(rfcId, validation.eLayoutFieldConfigId)
        Assert.Equal(2.5, validation.LevelRisk)
        Assert.Equal({"RFC invalido", "13", "^[A-Z]{4}\d{6}"}, {validation.MessageAlert, validation.ComparatorValue, validation.Regex})

        layout.Description = "Layout de nomina quincenal"
        Assert.Equal(1, layouts.Update(layout))
        Assert.Equal("Layout de nomina quincenal", layouts.GetEntityObject(layoutId).Description)
        rfc.ValueLenght = 12
        Assert.Equal(1, fields.Update(rfc))
        Assert.Equal(12, fields.GetEntityObject(rfcId).ValueLenght)
        validation.ComparatorType = 4
        Assert.Equal(1, validations.Update(validation))
        Assert.Equal(4, validations.GetEntityObject(validationId).ComparatorType)
        Assert.Null(validations.GetEntityObject(999999))
        Assert.Equal("Nomina", layouts.GetEntityObject(layoutId).Name)
    End Sub

    <Fact>
    Public Sub ELayout_ANothingLayout_IsRefused()
        Dim ex = Assert.Throws(Of Exception)(Sub() Call New CLS_eLayoutConfig_DAL().Insert(Nothing))
        Assert.Contains("Nulo", ex.Message)
    End Sub

    ' J142
    <Fact>
    Public Sub SemaphoreConfig_InsertsReadsUpdatesFindsAndDeletes_WithItsFilterColours()
        Dim dal As New CLS_SemaphoreConfigDAL()
        Dim firstId As Integer = dal.Insert(New CLS_SemaphoreConfigInfo With {.Code = "SEM1", .Name = "Cobranza", .ScheduleId = 3, .WorkspaceId = 4, .GreenFilterId = 11, .YellowFilterId = 12, .RedFilterId = 13, .DescriptionGreen = "Al corriente", .UsarAgenda = True})
        Dim secondId As Integer = dal.Insert(New CLS_SemaphoreConfigInfo With {.Code = "SEM2", .Name = "Pagos", .GreenFilterId = 21})
        Assert.Equal(firstId, dal.GetId("SEM1"))
        Assert.Equal(secondId, dal.GetId("SEM2"))
        Assert.Equal(0, dal.GetId("NOEXISTE"))

        Dim read As CLS_SemaphoreConfigInfo = dal.GetEntityObject(firstId)
        Assert.Equal({4, 11, 12, 13}, {read.WorkspaceId, read.GreenFilterId, read.YellowFilterId, read.RedFilterId})
        Assert.Equal({"SEM1", "Cobranza", "Al corriente"}, {read.Code, read.Name, read.DescriptionGreen})
        Assert.True(read.UsarAgenda)

        read.Name = "Cobranza vencida"
        dal.Update(read)
        Dim updated As CLS_SemaphoreConfigInfo = dal.GetEntityObject("SEM1")
        Assert.Equal("Cobranza vencida", updated.Name)
        Assert.Equal(13, updated.RedFilterId)
        Assert.Equal(secondId, Assert.Single(dal.FindBy(New CLS_SemaphoreConfigInfo With {.GreenFilterId = 21})).Id)

        dal.Delete(secondId)
        Assert.Equal(0, dal.GetId("SEM2"))
    End Sub

    ' J132
    <Fact>
    Public Sub Policy_InsertsReadsUpdates_AndGivesConsecutiveGroupFolios_AndKeepsAnActiveStatus()
        Dim dal As New CLS_PolicyDAL()
        Dim firstId As Integer = dal.Insert(New CLS_PolicyConfigInfo With {.Code = "POL1", .Name = "Polizas de ingresos", .ActualFolio = 41, .BookId = 7, .Status = CLS_PolicyConfigInfo.eStatus.Activo, .TemplateId = 2, .AccountingSystemId = 3})
        Dim secondId As Integer = dal.Insert(New CLS_PolicyConfigInfo With {.Code = "POL2", .Name = "Polizas de egresos"})
        Assert.NotEqual(firstId, secondId)

        Dim read As CLS_PolicyConfigInfo = dal.GetPolicyInfo(firstId)
        Assert.Equal(CLS_PolicyConfigInfo.eStatus.Activo, read.Status)
        Assert.Equal({"POL1", "Polizas de ingresos"}, {read.Code, read.Name})
        Assert.Equal({7, 2, 3}, {read.BookId, read.TemplateId, read.AccountingSystemId})
        Assert.Equal(CLS_PolicyConfigInfo.eStatus.Inactivo, dal.GetPolicyInfo("POL2").Status)

        Assert.Equal(42, dal.GetNextGroupFolio(firstId))
        Assert.Equal(43, dal.GetNextGroupFolio(firstId))
        read = dal.GetPolicyInfo(firstId)
        Assert.Equal(43L, read.ActualFolio)
        read.Name = "Ingresos"
        read.Status = CLS_PolicyConfigInfo.eStatus.Inactivo
        Assert.Equal(1L, dal.Update(read))
        Assert.Equal(CLS_PolicyConfigInfo.eStatus.Inactivo, dal.GetPolicyInfo("POL1").Status)
        Assert.Equal("Ingresos", dal.GetPolicyInfo(firstId).Name)
        Assert.Null(dal.GetPolicyInfo("NOEXISTE"))
    End Sub

    ' J133
    <Fact>
    Public Sub PolicyFieldConfig_ReadsTheFieldsOfAConfiguration_UpdatesAndClearsThem()
        Dim dal As New CLS_PolicyFieldConfigDAL()
        Dim chargeId As Integer = dal.Insert(New CLS_PolicyFieldConfigInfo With {.ConfigurationId = 133, .FieldName = "CARGO", .FieldType = "Numero", .SectionType = "Detail", .IsCharge = True})
        dal.Insert(New CLS_PolicyFieldConfigInfo With {.ConfigurationId = 133, .FieldName = "GRUPO", .SectionType = CLS_PolicyFieldConfigInfo.cSectionType.GroupInfo, .IsGroup = True, .IsIdCaptura = True})
        dal.Insert(New CLS_PolicyFieldConfigInfo With {.ConfigurationId = 134, .FieldName = "OTRO"})

        Dim fields As List(Of CLS_PolicyFieldConfigInfo) = dal.GetFieldsConfiguration("133")
        Assert.Equal({"CARGO", "GRUPO"}, fields.Select(Function(f) f.FieldName).OrderBy(Function(n) n).ToArray())
        Dim charge As CLS_PolicyFieldConfigInfo = fields.Single(Function(f) f.Id = chargeId)
        Assert.True(charge.IsCharge)
        Assert.False(charge.IsCredit)
        Assert.True(fields.Single(Function(f) f.FieldName = "GRUPO").IsIdCaptura)

        charge.IsCredit = True
        Assert.Equal(1L, dal.Update(charge))
        Assert.True(dal.GetFieldsConfiguration("133").Single(Function(f) f.Id = chargeId).IsCredit)
        Assert.True(dal.ClearFields(133))
        Assert.Empty(dal.GetFieldsConfiguration("133"))
        Assert.Single(dal.GetFieldsConfiguration("134"))
        Assert.Null(dal.GetFieldsConfiguration("0"))
    End Sub

    ' J145
    <Fact>
    Public Sub TemplateHdrPage_TwoPagesOfATemplate_InsertReadUpdateAndFind()
        Dim firstId As Integer = CLS_Template_HDR_Page.Insert(New CLS_TemplateHeaderPageInfo With {.TemplateId = 145, .Name = "Generales", .Description = "Pagina 1", .Order = 1})
        Dim secondId As Integer = CLS_Template_HDR_Page.Insert(New CLS_TemplateHeaderPageInfo With {.TemplateId = 145, .Name = "Importes", .Description = "Pagina 2", .Order = 2})
        Dim read As CLS_TemplateHeaderPageInfo = CLS_Template_HDR_Page.GetEntityObject(secondId)
        Assert.Equal({"Importes", "Pagina 2"}, {read.Name, read.Description})
        Assert.Equal({145, 2, secondId}, {read.TemplateId, read.Order, read.Id})

        read.Name = "Importes y saldos"
        CLS_Template_HDR_Page.Update(read)
        Assert.Equal("Importes y saldos", CLS_Template_HDR_Page.GetEntityObject(secondId).Name)
        Dim pages As List(Of CLS_TemplateHeaderPageInfo) = CLS_Template_HDR_Page.FindBy(New CLS_TemplateHeaderPageInfo With {.TemplateId = 145})
        Assert.Equal({firstId, secondId}, pages.Select(Function(pg) pg.Id).ToArray())
        Assert.Equal(firstId, Assert.Single(CLS_Template_HDR_Page.FindBy(New CLS_TemplateHeaderPageInfo With {.Name = "Generales"})).Id)
        Assert.Null(CLS_Template_HDR_Page.GetEntityObject(999999))
    End Sub

    ' J138
    <Fact>
    Public Sub ProgramParameters_TheParametersOfAProcedure()
        Dim dal As New CLS_ProgramParametersDAL()
        Dim dateId As Integer = dal.Insert(New CLS_ProgramParametersInfo With {.ProcedureId = 138, .Name = "@FechaInicial", .Description = "Fecha inicial", .FieldType = "Fecha", .Mandatory = True, .Read_Only = False, .IdHelp = 4})
        Dim bookId As Integer = dal.Insert(New CLS_ProgramParametersInfo With {.ProcedureId = 138, .Name = "@Libro", .FieldType = "Numero", .Read_Only = True, .DefaultValue = "5"})
        dal.Insert(New CLS_ProgramParametersInfo With {.ProcedureId = 139, .Name = "@Otro"})

        Assert.Equal({dateId, bookId}, dal.GetEntityObjectsList(138).Select(Function(pp) pp.Id).ToArray())
        Dim read As CLS_ProgramParametersInfo = dal.GetEntityObjects("@Libro", 138)
        Assert.Equal(bookId, read.Id)
        Assert.True(read.Read_Only)
        Assert.False(read.Mandatory)
        Assert.True(dal.GetEntityObjects(dateId).Mandatory)
        read.DefaultValue = "6"
        dal.Update(read)
        Assert.Equal("6", dal.GetEntityObjects(bookId).DefaultValue)
        Assert.Equal(3, dal.GetSimpleTableHelp().Rows.Count)
        Assert.Equal(1, dal.Delete(bookId))
        Assert.Equal(0, dal.Delete(bookId))
        Assert.Equal({dateId}, dal.GetEntityObjectsList(138).Select(Function(pp) pp.Id).ToArray())
    End Sub

    ' J141
    <Fact>
    Public Sub ScheduleUserBookConfiguration_InsertsReadsAndUpdatesTheDisplaySettings()
        Dim dal As New CLS_ScheduleUserBookConfigurationDAL()
        Assert.Null(dal.GetEntityObject())
        dal.Insert(New CLS_ScheduleUserConfigurationInfo With {.InitialHour = "08:00", .FinalHour = "18:00", .Interval = 30, .AnticipationDays = 2, .ViewExpiredActivities = True, .BackgroundColor = System.Drawing.Color.Red, .TextFinalizadoColor = System.Drawing.Color.FromArgb(10, 20, 30), .GroupType = 1, .ActiveViewType = 2})
        Dim read As CLS_ScheduleUserConfigurationInfo = dal.GetEntityObject()
        Assert.Equal({"08:00", "18:00"}, {read.InitialHour, read.FinalHour})
        Assert.Equal({30, 2, 1, 2}, {read.Interval, read.AnticipationDays, read.GroupType, read.ActiveViewType})
        Assert.True(read.ViewExpiredActivities)
        Assert.Equal(System.Drawing.Color.Red.ToArgb(), read.BackgroundColor.ToArgb())
        Assert.Equal(System.Drawing.Color.FromArgb(10, 20, 30).ToArgb(), read.TextFinalizadoColor.ToArgb())

        read.FinalHour = "20:00"
        read.Interval = 15
        Assert.Equal(1, dal.Update(read))
        read = dal.GetEntityObject()
        Assert.Equal("20:00", read.FinalHour)
        Assert.Equal(15, read.Interval)
    End Sub

    ' J131
    <Fact>
    Public Sub PasosFlujo_ACycleOfTwoStepsWithItsSignerGroups()
        Dim dal As New CLS_PasosFlujoDeTrabajoDAL()
        Dim reviewId As Integer = dal.Insert(New CLS_PasosFlujoDeTrabajoInfo With {.IdCiclo = 131, .ClavePaso = "REV", .Nombre = "Revision", .OrdenDelPaso = 1, .DigitalizaParaFirmar = True})
        Dim signId As Integer = dal.Insert(New CLS_PasosFlujoDeTrabajoInfo With {.IdCiclo = 131, .ClavePaso = "FIR", .Nombre = "Firma", .OrdenDelPaso = 2, .PermiteImportarDocto = True})
        Dim reviewSigners As Integer = Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModPModuleBase.GrupoFirmantes, BookFields("CicloId", 131, "PasoFlujoTrabajo", "REV", "Firmante", 1))
        Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModPModuleBase.GrupoFirmantes, BookFields("CicloId", 131, "PasoFlujoTrabajo", "FIR", "Firmante", 1))
        Dim reviewGroup As Integer = Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModGrupos, BookFields("CicloId", 131, "ClavePaso", "REV", "Nombre", "Revisores"))
        Dim signGroup As Integer = Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModGrupos, BookFields("CicloId", 131, "ClavePaso", "FIR", "Nombre", "Firmantes"))
        Dim userId As Integer = CInt(SystemScalar("INSERT INTO Usuarios (Iniciales) VALUES ('JPR'); SELECT SCOPE_IDENTITY()"))
        Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModGruposUsuarios, BookFields("IdGrupo", reviewGroup, "IdUsuario", userId))
        Functions.InsertinBook(CLS_PasosFlujoDeTrabajoDAL.ModGruposUsuarios, BookFields("IdGrupo", signGroup, "IdUsuario", userId))

        Dim step1 As DataRow = dal.GetEntityObject_dt(reviewId).Rows(0)
        Assert.Equal("Revision", step1("Nombre"))
        Assert.True(dal.GetEntityObject_dr(step1).DigitalizaParaFirmar)
        Dim signStep As CLS_PasosFlujoDeTrabajoInfo = dal.GetEntityObjectByOrdenPaso(2, 131)
        Assert.Equal({signId, 131}, {signStep.Id, signStep.IdCiclo})
        Assert.True(signStep.PermiteImportarDocto)
        signStep.Nombre = "Firma final"
        dal.Update(signStep)
        Assert.Equal("Firma final", dal.GetEntityObjectByOrdenPaso(2, 131).Nombre)

        Dim filtered As DataTable = dal.GetFilterByID(131, reviewSigners)
        Assert.Equal("REV", Assert.Single(filtered.Rows.Cast(Of DataRow)())("ClavePaso"))
        Assert.Equal({"FIR", "REV"}, dal.GetFilterSimpleHelpTable(131).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("ClavePaso"))).ToArray())
        Assert.Equal({"Firmantes", "Revisores"}, dal.GetGruposUsuario("JPR", 131).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Nombre"))).OrderBy(Function(n) n).ToArray())
        Assert.Null(dal.GetGruposUsuario("XXX", 131))
        Assert.True(dal.GetPermisoFirmaDigit(131, reviewGroup))
        Assert.False(dal.GetPermisoFirmaDigit(131, signGroup))

        Assert.Equal(1, dal.Delete(signId))
        Assert.Null(dal.GetEntityObject_dt(signId))
    End Sub

    ' J136
    <Fact>
    Public Sub ProductoSatellite_ProjectProducts_InsertReadUpdateVersionListAndDelete()
        Dim dal As New CLS_ProductoSatelliteDAL()
        Dim reportsId As Integer = dal.Insert(New CLS_ProductoSatelliteInfo With {.Name = "Reportes", .Version = "1.0", .Description = "Reportes contables", .URL = "http://host/rep", .ExeFile = "rep.exe", .Icon = "rep.ico"})
        Dim payrollId As Integer = dal.Insert(New CLS_ProductoSatelliteInfo With {.Name = "Nomina", .Version = "2.1"})
        Dim read As CLS_ProductoSatelliteInfo = dal.GetEntityObject(reportsId)
        Assert.Equal({"Reportes", "1.0", "Reportes contables", "http://host/rep", "rep.exe", "rep.ico"}, {read.Name, read.Version, read.Description, read.URL, read.ExeFile, read.Icon})
        Assert.Equal(payrollId, dal.GetEntityObjectByName("Nomina").Id)

        read.Description = "Reportes financieros"
        dal.Update(read)
        Assert.Equal(1, dal.UpdateVersion(New CLS_ProductoSatelliteInfo With {.Id = reportsId, .Name = "Reportes", .Version = "1.1"}))
        read = dal.GetEntityObject(reportsId)
        Assert.Equal({"1.1", "Reportes financieros"}, {read.Version, read.Description})
        Assert.Equal({reportsId, payrollId}, dal.GetProductos().Select(Function(pr) pr.Id).ToArray())
        dal.Delete(payrollId)
        Assert.Null(dal.GetEntityObject(payrollId))
        Assert.Null(dal.GetEntityObjectByName("Nomina"))
    End Sub

    ''' <summary>What SaveBitacora reads from the status it is given (late bound).</summary>
    Public Class SatelliteStatus
        Public Property InstallationDate As Date
        Public Property Codigo As String
        Public Property Tabla As String
        Public Property RecordId As String
        Public Property Action As String
        Public Property Observacion As String
    End Class

    ' J137
    <Fact>
    Public Sub ProductoSatellite_CentralProducts_InsertUpdateReadWithTheInstallationDates_AndTheAuditLog()
        Dim dal As New CLS_ProductoSatelliteDAL()
        Dim license As String = [GLOBAL].CONFIG.LicenseSerial
        Dim project As String = [GLOBAL].CONFIG.ProjectCode
        Dim firstId As Integer = dal.InsertInDbMinetra(New CLS_ProductoSatelliteInfo With {.Name = "Tablero", .Version = "3.0", .ExeFile = "tab.exe", .ExpirationDate = New Date(2027, 6, 30)}, project, license)
        Dim secondId As Integer = dal.InsertInDbMinetra(New CLS_ProductoSatelliteInfo With {.Name = "Timbrado", .Version = "1.0"}, project, license)
        Assert.Equal(firstId + 1, secondId)
        DataAccess.SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO ProductosProyecto (id_ProductoSatelite, id_Instalacion, ExpirationDate, InstallationDate) VALUES ({0}, '{1}', '20271231', '20260101')", firstId, project), [GLOBAL].CONFIG_CORP.DbMinetraConnectionString)

        Dim read As CLS_ProductoSatelliteInfo = dal.GetEntityObjectByName("Tablero", project)
        Assert.Equal({"Tablero", "3.0", "tab.exe"}, {read.Name, read.Version, read.ExeFile})
        Assert.Equal({New Date(2027, 12, 31), New Date(2026, 1, 1)}, {read.ExpirationDate, read.InstallationDate})
        read.Version = "3.1"
        read.License = license
        dal.UpdateInDbMinetra(read, project, license)
        Assert.Equal("3.1", dal.GetEntityObjectByName("Tablero", project).Version)
        Assert.Equal("3.1", CStr(dal.GetEntityObjectRow(firstId)("Version")))
        Assert.Equal({"Tablero", "Timbrado"}, dal.GetProductosTable().Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("LShortName"))).ToArray())
        dal.DeleteInDbMinetra(secondId)
        Assert.Null(dal.GetEntityObjectByName("Timbrado", project))

        Assert.Equal(1, dal.SaveBitacora(New SatelliteStatus With {.InstallationDate = New Date(2026, 1, 1), .Codigo = "Tablero", .Tabla = "ProductoSatelite", .RecordId = CStr(firstId), .Action = "UPDATE", .Observacion = "Version 3.1"}))
        Assert.Equal("Version 3.1", DataAccess.SqlHelper.ExecuteScalar("SELECT Comments FROM Bitacora WHERE LShortName = 'Tablero'", [GLOBAL].CONFIG_CORP.DbMinetraConnectionString))
        Assert.Throws(Of Exception)(Function() dal.SaveBitacora(New Object()))
    End Sub

    ' J139
    <Fact>
    Public Sub ScheduleAppointment_InsertsUpdatesAndListsAppointments()
        Dim agendaBook As Integer = CInt(SystemScalar("SELECT dbo.GetBookId('Agenda_Sistema')"))
        Dim schedule As New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "Agenda_Sistema", .IsPublic = False}
        Dim appointments As New CLS_ScheduleAppointment With {.ScheduleConfigInfo = schedule}
        Dim visitId As Integer = appointments.InsertAppointment(New CLS_ScheduleAppointmentInfo With {.ActivityTypeName = "Visita", .AssignedUser = "JPR", .StartDate = New Date(2026, 12, 1), .StartHour = "09", .StartMinute = "30", .AllDay = True, .Location = "Oficina", .PercentComplete = 50, .Type = 1})
        Dim callId As Integer = appointments.InsertAppointment(New CLS_ScheduleAppointmentInfo With {.ActivityTypeName = "Llamada", .AssignedUser = "ANA", .Supervisor = "JPR", .StartDate = New Date(2026, 12, 20), .Notify = True})
        Dim visit As CLS_ScheduleAppointmentInfo = appointments.GetEntityObject(visitId)
        Assert.Equal({"Visita", "JPR", "Oficina", "Agenda_Sistema", "09", "30"}, {visit.ActivityTypeName, visit.AssignedUser, visit.Location, visit.ScheduleConfigCode, visit.StartHour, visit.StartMinute})
        Assert.Equal(New Date(2026, 12, 1), visit.StartDate)
        Assert.True(visit.AllDay)
        Assert.False(visit.Notify)
        Assert.True(appointments.GetEntityObject(callId).Notify)

        visit.Comment = "Llevar contrato"
        visit.StatusId = CLS_ScheduleAppointmentInfo.eStatus.EnProceso
        Assert.Equal(1L, appointments.UpdateAppointment(visit))
        visit = appointments.GetEntityObject(visitId)
        Assert.Equal("Llevar contrato", visit.Comment)
        Assert.Equal(CLS_ScheduleAppointmentInfo.eStatus.EnProceso, visit.StatusId)
        Assert.Equal(callId, Assert.Single(appointments.FindBy(New CLS_ScheduleAppointmentInfo With {.AssignedUser = "ANA"})).Id)
        Dim taskId As Integer = appointments.Insert(New CLS_ScheduleAppointmentInfo With {.ActivityTypeName = "Tarea", .AssignedUser = "LUZ", .StartDate = New Date(2026, 12, 5), .Notify = True})
        Dim task As CLS_ScheduleAppointmentInfo = appointments.GetEntityObject(taskId)
        Assert.True(task.Notify)
        task.Resultado = "Hecho"
        Assert.Equal(1L, appointments.Update(task))
        Assert.Equal("Hecho", appointments.GetEntityObject(taskId).Resultado)

        ' Before the 10th only the visit is due and not yet acknowledged.
        Assert.Equal(1, appointments.GetExpiredActivitiesNumber(schedule, "JPR", New Date(2026, 12, 10)))
        Assert.Equal(0, appointments.GetExpiredActivitiesNumber(schedule, "ANA", New Date(2026, 12, 10)))
        SystemScalar("UPDATE " & Functions.GetHeaderTableName(CLS_ScheduleAppointment.BookName) & " SET Referencia_ID = ID")
        Dim mine As DataTable = appointments.GetAppointments("JPR", New List(Of CLS_ScheduleConfigInfo) From {schedule})
        Assert.Equal({visitId, callId}, mine.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("ID"))).OrderBy(Function(i) i).ToArray())
        Assert.Null(appointments.GetAppointments("JPR", New List(Of CLS_ScheduleConfigInfo)))

        Assert.Equal(1L, appointments.DeleteAppointment(callId))
        Assert.Null(appointments.GetEntityObject(callId))
    End Sub

    ' J140
    <Fact>
    Public Sub ScheduleConfig_InsertsReadsUpdatesFinds_AndCreatesTheDetailView()
        Dim dal As New CLS_ScheduleConfigDAL()
        Dim agendaBook As Integer = CInt(SystemScalar("SELECT dbo.GetBookId('Agenda_Sistema')"))
        Dim salesId As Integer = dal.Insert(New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "VENTAS", .Name = "Agenda de ventas", .IsPublic = True, .Notificar = True, .ReportId1 = 5})
        Dim supportId As Integer = dal.Insert(New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "SOPORTE", .Name = "Agenda de soporte"})
        Assert.Throws(Of Exception)(Function() dal.Insert(New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "VENTAS"}))
        Assert.Equal(salesId, dal.GetId("VENTAS"))
        Dim sales As CLS_ScheduleConfigInfo = dal.GetScheduleConfig(salesId)
        Assert.Equal({"VENTAS", "Agenda de ventas"}, {sales.Code, sales.Name})
        Assert.True(sales.IsPublic)
        Assert.True(sales.Notificar)
        Assert.Equal({agendaBook, 5}, {sales.BookId, sales.ReportId1})
        Assert.False(dal.GetScheduleConfig("SOPORTE").IsPublic)

        SystemScalar("ALTER TABLE scheduledetailinst ADD VENTAS numeric(9) NULL")
        SystemScalar("ALTER TABLE " & Functions.GetHeaderTableName(CLS_ScheduleAppointment.BookName) & " ADD VENTAS numeric(9) NULL")
        dal.CreateView(sales)
        Assert.Equal("iView_scheduledetail_VENTAS", sales.ViewName)
        Assert.Equal(0, CInt(SystemScalar("SELECT COUNT(*) FROM iView_scheduledetail_VENTAS")))
        dal.Update(sales)
        Assert.Equal("iView_scheduledetail_VENTAS", dal.GetScheduleConfig("VENTAS").ViewName)
        Assert.Equal(supportId, Assert.Single(dal.FindBy(New CLS_ScheduleConfigInfo With {.Name = "Agenda de soporte"})).Id)
        Assert.Throws(Of Exception)(Function() dal.CreateView(New CLS_ScheduleConfigInfo With {.BookId = agendaBook, .Code = "NOEXISTE"}))
        dal.Delete(supportId)
        Assert.Equal(0, dal.GetId("SOPORTE"))
    End Sub

    ' J144
    <Fact>
    Public Sub TemplateFilters_AFilterWithTwoDetails_InsertLoadUpdateAndFind()
        Dim filter As New CLS_TemplateFilters With {.TemplateId = 144, .FilterSelection = "CLIENTE = @CLIENTE AND FECHA >= @DESDE", .FilterDescription = "Ventas por cliente", .ModifiedQuery = True,
            .FilterCollection = New List(Of CLS_TemplateFilters_Detail) From {
                New CLS_TemplateFilters_Detail With {.VariableName = "@CLIENTE", .FieldName = "CLIENTE", .FieldDescription = "Cliente", .FieldBookType = "STRING", .Operator = "=", .DefValue = "O'Brien", .Ask = True, .FieldHelpId = 7},
                New CLS_TemplateFilters_Detail With {.VariableName = "@DESDE", .Concatena = "AND", .FieldName = "FECHA", .FieldBookType = "DATE", .Operator = ">=", .Obligatorio = True, .EnvironmentVariable = 2}}}
        Dim filterId As Integer = filter.Insert()
        Dim other As Integer = New CLS_TemplateFilters With {.TemplateId = 145, .FilterDescription = "Otro filtro"}.Insert()
        Assert.Equal(filterId + 1, other)

        Dim details As List(Of CLS_TemplateFilters_Detail) = CLS_TemplateFilters.GetFilterCollection(filterId)
        Assert.Equal({"@CLIENTE", "@DESDE"}, details.Select(Function(d) d.VariableName).ToArray())
        Assert.Equal({filterId, filterId}, details.Select(Function(d) d.Id).ToArray())
        Assert.Equal({"O'Brien", "STRING", "="}, {details(0).DefValue, details(0).FieldBookType, details(0).Operator})
        Assert.True(details(0).Ask)
        Assert.True(details(1).Obligatorio)
        Assert.Equal({7, 2}, {details(0).FieldHelpId, details(1).EnvironmentVariable})

        Dim loaded As New CLS_TemplateFilters(filterId)
        Assert.Equal({"CLIENTE = @CLIENTE AND FECHA >= @DESDE", "Ventas por cliente"}, {loaded.FilterSelection, loaded.FilterDescription})
        Assert.Equal(144, loaded.TemplateId)
        Assert.True(loaded.ModifiedQuery)
        loaded.FilterSelection = "CLIENTE = @CLIENTE"
        loaded.FilterCollection.RemoveAt(1)
        loaded.Update()
        Assert.Equal("CLIENTE = @CLIENTE", New CLS_TemplateFilters(filterId).FilterSelection)
        Assert.Single(CLS_TemplateFilters.GetFilterCollection(filterId))

        Assert.Equal(filterId, Assert.Single(CLS_TemplateFilters.FindBy(New CLS_TemplateFilters With {.TemplateId = 144})).FilterId)
        Assert.Equal(other, Assert.Single(CLS_TemplateFilters.FindBy(New CLS_TemplateFilters With {.FilterDescription = "filtro"})).FilterId)
        Assert.Equal(other, CLS_TemplateFilters.GetFilterId("Otro filtro"))
        Assert.Null(CLS_TemplateFilters.GetFilterCollection(other))
        Assert.Null(CLS_TemplateFilters.FindBy(New CLS_TemplateFilters With {.TemplateId = 999}))
    End Sub

    ' J146
    <Fact>
    Public Sub TriggersSQL_DefinitionsAreKept_AndADeployedTriggerFiresOnAnInsert()
        Dim audit As New CLS_TriggersSQL_Info With {.Name = "trAuditaTriggers", .Code = "AUD", .Description = "Sin auditar", .BookNameTrigger = CLS_TriggersSQL_DAL.BookName, .IsTriggerInserted = 1,
            .TriggerScript = "UPDATE tSQLTriggers SET Description = 'Auditado' WHERE CVE_ENC IN (SELECT CVE_ENC FROM inserted)"}
        Dim auditId As Integer = CLS_TriggersSQL_DAL.Insert(audit)
        Dim otherId As Integer = CLS_TriggersSQL_DAL.Insert(New CLS_TriggersSQL_Info With {.Name = "trOtro", .Code = "OTRO", .TriggerScript = "SET NOCOUNT ON ; PRINT 'x'", .IsTriggerUpdated = 1})
        Dim read As CLS_TriggersSQL_Info = CLS_TriggersSQL_DAL.GetEntityObjects(auditId)
        Assert.Equal({"trAuditaTriggers", "AUD", CLS_TriggersSQL_DAL.BookName}, {read.Name, read.Code, read.BookNameTrigger})
        Assert.Equal({1, 0, 0}, {read.IsTriggerInserted, read.IsTriggerUpdated, read.IsTriggerDeleted})
        Assert.Equal(otherId, CLS_TriggersSQL_DAL.GetEntityObjectsByCode("OTRO").Id)
        Assert.Equal(0, CLS_TriggersSQL_DAL.UpdateFieldTriggerScript())
        Assert.Equal(" PRINT 'x'", CLS_TriggersSQL_DAL.GetEntityObjects(otherId).TriggerScript)

        CLS_TriggersSQL_DAL.UpdateSQLBDD_Trigger(read)
        ' Deployed again, the trigger is dropped and created anew.
        CLS_TriggersSQL_DAL.UpdateSQLBDD_Trigger(read)
        Assert.Contains("TRAUDITATRIGGERS", CLS_TriggersSQL_DAL.GetSimpleHelpTable_TriggersBDDSQL().Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("name")).ToUpperInvariant()))
        Dim firedId As Integer = CLS_TriggersSQL_DAL.Insert(New CLS_TriggersSQL_Info With {.Name = "trNuevo", .Code = "NUEVO", .Description = "Sin auditar"})
        Assert.Equal("Auditado", CLS_TriggersSQL_DAL.GetEntityObjects(firedId).Description)
        Assert.Equal("Sin auditar", CLS_TriggersSQL_DAL.GetEntityObjects(auditId).Description)

        read.Description = "Audita las altas"
        CLS_TriggersSQL_DAL.Update(read)
        Assert.Equal("Audita las altas", CLS_TriggersSQL_DAL.GetEntityObjectsByCode("AUD").Description)
        CLS_TriggersSQL_DAL.Delete(otherId)
        Assert.Null(CLS_TriggersSQL_DAL.GetEntityObjects(otherId))
        Assert.Null(CLS_TriggersSQL_DAL.GetEntityObjects(0))
        SystemScalar("DROP TRIGGER TRAUDITATRIGGERS")
    End Sub

End Class
