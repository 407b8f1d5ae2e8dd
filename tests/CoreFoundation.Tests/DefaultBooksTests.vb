Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
Imports LORVAVEX.PROCNASA
Imports Xunit

' issue 15
''' <summary>DefaultBooks II: products, categories, company profile, chart of accounts, journal entries (J87, J89, J92-J95, J100).</summary>
<Collection("StandIn")>
Public Class DefaultBooksIITests

    Private ReadOnly Fixture As StandInFixture

    Public Sub New(ByVal Fixture As StandInFixture)
        Me.Fixture = Fixture
    End Sub

    Private Shared Function Scalar(ByVal Sql As String) As Object
        Return DataAccess.SqlHelper.ExecuteScalar(Sql, [GLOBAL].CONFIG.SystemConnectionString)
    End Function

    ' J87
    <Fact>
    Public Sub Product_InsertsReadsUpdatesAndFindsProductsByCode()
        Dim dao As New CLS_ProductDAO()
        Dim firstId As Integer = dao.Insert(New CLS_ProductInfo With {.Name = "Cafe", .Code = "P-01", .CategoryId = 7, .Price = 12.5D, .Tax = 16D, .AfectaExistencia = 1, .Descuento = 2.5D, .ValidaCtaContable = True})
        Dim secondId As Integer = dao.Insert(New CLS_ProductInfo With {.Name = "Te O'Hara", .Code = "P-02", .CategoryId = 7, .Price = 8D})
        Assert.Equal(firstId + 1, secondId)

        Dim first As CLS_ProductInfo = dao.GetEntityObject(CLng(firstId))
        Assert.Equal({"Cafe", "P-01"}, {first.Name, first.Code})
        Assert.Equal({7, 1}, {first.CategoryId, first.AfectaExistencia})
        Assert.Equal(12.5D, first.Price)
        Dim second As CLS_ProductInfo = dao.GetEntityObject("P-02")
        Assert.Equal(secondId, second.Id)
        Assert.Equal("Te O'Hara", second.Name)

        second.Price = 9.75D
        second.Description = "Negro"
        Assert.Equal(1, dao.Update(second))
        Assert.Equal(9.75D, dao.GetEntityObject(CLng(secondId)).Price)
        Assert.Equal("Negro", dao.GetEntityObject("P-02").Description)

        Assert.Equal({"P-01", "P-02"}, dao.FindByCodes(New List(Of String) From {"P-02", "P-01", "P-99"}).Select(Function(p) p.Code).ToArray())
        Assert.Equal(secondId, Assert.Single(dao.FindBy(New CLS_ProductInfo With {.CategoryId = 7, .Name = "Te O'Hara"})).Id)
        Assert.Null(dao.GetEntityObject("P-99"))
        Assert.Throws(Of Exception)(Function() dao.Insert(Nothing))

        Functions.InsertinBook("ePurchaseDetails", New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues) From {New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Id", secondId, FieldType.Numero)})
        Dim report As DataTable = dao.GetReport()
        Assert.Equal({"Cafe|P-01", "Te O'Hara|P-02"}, report.Rows.Cast(Of DataRow)().Where(Function(r) CInt(r("Id")) >= firstId).Select(Function(r) r("NAME") & "|" & r("CODE")).ToArray())
    End Sub

    ' J92
    <Fact>
    Public Sub ProductCategory_InsertsReadsUpdatesAndDeletesCategories_AlsoByBookId()
        Dim dao As New CLS_ProductCategoryDAO()
        Dim bookId As Integer = New CLS_Conf_Bloq().GetBookId(CLS_ProductCategoryDAO.BookName)
        Dim firstId As Integer = dao.Insert(New CLS_ProductCategoryInfo With {.Code = "BEB", .Name = "Bebidas", .IsActive = True})
        Dim secondId As Integer = dao.Insert(bookId, New CLS_ProductCategoryInfo With {.Code = "CAL", .Name = "Calientes", .ParentId = firstId})

        Dim second As CLS_ProductCategoryInfo = dao.GetEntityObject(secondId)
        Assert.Equal({"CAL", "Calientes"}, {second.Code, second.Name})
        Assert.Equal(firstId, second.ParentId)
        Assert.False(second.IsActive)
        Assert.True(dao.GetEntityObject(firstId).IsActive)

        second.IsActive = True
        second.Description = "Cafe y te"
        Assert.Equal(1, dao.Update(second))
        second.Name = "Bebidas calientes"
        Assert.Equal(1, dao.Update(bookId, second))
        Dim updated As CLS_ProductCategoryInfo = dao.GetEntityObject(secondId)
        Assert.Equal({"Bebidas calientes", "Cafe y te"}, {updated.Name, updated.Description})
        Assert.True(updated.IsActive)

        Assert.Equal(1, dao.Delete(bookId, secondId))
        Assert.Null(dao.GetEntityObject(secondId))
        Assert.Equal(0, dao.Delete(bookId, secondId))
        Assert.NotNull(dao.GetEntityObject(firstId))
        Assert.Throws(Of Exception)(Function() dao.Insert(Nothing))
    End Sub

    ' J89, J95
    <Fact>
    Public Sub CompanyProfile_IsWrittenAndReadThroughBothClasses()
        Dim company As New CLS_CompanyDAO()
        Dim compania As New CLS_CompaniaDAO()
        Dim id As Integer = company.Insert(New CLS_CompanyInfo With {.RFC = "AAA010101AAA", .RazonSocial = "Cafes del Sur", .Calle = "Reforma", .NoExterior = "12", .CodigoPostal = "44100", .Telefono1 = "555-0101", .Web = "cafes.example"})
        Assert.Equal(id, company.GetDocumentNumber())
        Dim read As CLS_CompanyInfo = company.GetEntityObject()
        Assert.Equal({"AAA010101AAA", "Cafes del Sur", "12", "555-0101"}, {read.RFC, read.RazonSocial, read.NoExterior, read.Telefono1})

        Dim info As CLS_CompaniaInfo = compania.GetCompaniaInfo()
        Assert.Equal(id, info.Id)
        Assert.Equal({"AAA010101AAA", "Cafes del Sur", "Reforma"}, {info.Rfc, info.RazonSocial, info.DomicilioFical.Calle})
        Assert.Equal(id, compania.GetDocumentNumber())

        info.RazonSocial = "Cafes del Sur SA"
        info.DomicilioFical.noExterior = "12-B"
        info.Telefono = "555-0199"
        Assert.Equal(1, compania.Update(info))
        Dim again As CLS_CompaniaInfo = compania.GetCompaniaInfo()
        Assert.Equal({"Cafes del Sur SA", "12-B", "555-0199"}, {again.RazonSocial, again.DomicilioFical.noExterior, again.Telefono})
        Assert.Equal("Cafes del Sur SA", company.GetEntityObject().RazonSocial)

        read.Web = "cafesdelsur.example"
        Assert.Equal(1, company.Update(read))
        Assert.Equal("cafesdelsur.example", company.GetEntityObject().Web)
        Assert.Contains("RFC", compania.GetCompaniaTableSchema().Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName.ToUpperInvariant()))
        Assert.Throws(Of Exception)(Function() company.Insert(Nothing))
    End Sub

    ' J93, J94
    <Fact>
    Public Sub ChartOfAccounts_InsertsReadsListsAndDeletesAccounts_AndItsLevelProcedureRuns()
        Dim dal As New CLS_CuentaContableDAL()
        Dim bancos As Integer = dal.Insert(New CLS_CuentaContableInfo With {.CveCtaContable = "1100", .Descripcion = "BANCOS", .TipoCuenta = 1, .NivelSum = 1, .CategoriaCuenta = "A"})
        Dim norte As Integer = dal.Insert(New CLS_CuentaContableInfo With {.CveCtaContable = "1100-01", .Descripcion = "BANCO NORTE", .TipoCuenta = 1, .NivelSum = 8, .IdCuentaPadre = bancos, .EsDolares = True})
        Dim sur As Integer = dal.Insert(New CLS_CuentaContableInfo With {.CveCtaContable = "1100-02", .Descripcion = "BANCO SUR", .TipoCuenta = 1, .NivelSum = 8, .IdCuentaPadre = bancos})

        Dim read As CLS_CuentaContableInfo = dal.GetCuentaInfo("1100-01")
        Assert.Equal({norte, bancos}, {read.Id, read.IdCuentaPadre})
        Assert.Equal({"BANCO NORTE", "8"}, {read.Descripcion, CStr(read.NivelSum)})
        Assert.True(read.EsDolares)
        Assert.Equal("1100-02", dal.GetCuentaInfo(sur).CveCtaContable)
        Assert.Null(dal.GetCuentaInfo("9999"))
        Assert.Equal(3, dal.GetSimpleHelpTable().Rows.Count)

        Assert.True(dal.CreateActualizaNivelesCuenta())
        Assert.True(dal.CreateActualizaNivelesCuenta())
        DataAccess.SqlHelper.ExecuteNonQuery("EXEC actualiza_niveles_ctacont", [GLOBAL].CONFIG.SystemConnectionString)
        Dim sumaria As DataRow = Assert.Single(dal.GetCuentasNivelX(1).Rows.Cast(Of DataRow)())
        Assert.Equal("1100", sumaria("CveCtaContable"))
        Dim detalle As DataTable = dal.GetCuentasByCtaPadre("1100")
        Assert.Equal({"1100-01", "1100-02"}, detalle.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("CveCtaContable"))).OrderBy(Function(c) c).ToArray())
        Assert.Equal({"1100", "1100"}, detalle.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Nivel1"))).ToArray())
        Assert.Equal(2, dal.GetCuentasNivel8(New CLS_Conf_Bloq().GetBookId(CLS_CuentaContableDAL.BookName)).Rows.Count)
        Assert.Equal("BANCO SUR", Assert.Single(dal.GetCuentaByDescripcion("SUR").Rows.Cast(Of DataRow)())("Descripcion"))
        Assert.True(dal.AltaCuentaBySCR("17, 18", "1100"))
        Assert.True(dal.AltaCuentaBySCR("18", "1100"))
        Assert.Equal(bancos, dal.GetCuentaInfo("1100-18").IdCuentaPadre)
        Assert.Equal(4, dal.GetCuentasNivel8(New CLS_Conf_Bloq().GetBookId(CLS_CuentaContableDAL.BookName)).Rows.Count)

        DataAccess.SqlHelper.ExecuteNonQuery("INSERT INTO contactual.cat_tabest_det (nombre, fieldvalue) VALUES ('BALANCE GENERAL', '1100-02')", [GLOBAL].CONFIG.SystemConnectionString)
        Dim used As Exception = Assert.Throws(Of Exception)(Function() dal.DeleteCuenta("1100-02"))
        Assert.Contains("BALANCE GENERAL - 1100-02", used.Message)
        Assert.Equal(1, dal.DeleteCuenta("1100-01"))
        Assert.Null(dal.GetCuentaInfo("1100-01"))
        Assert.Equal(4, dal.GetSimpleHelpTable().Rows.Count)
    End Sub

    ''' <summary>A line of a journal entry of March 2026 on the account, in department 100.</summary>
    Private Shared Function Line(ByVal Cuenta As String, ByVal Cargo As Double, ByVal Credito As Double) As CLS_PolizaInfo
        Return New CLS_PolizaInfo With {.CveCtaContable = Cuenta, .CveDepartamento = "100", .Cargo = Cargo, .Credito = Credito, .AnioProceso = 2026, .MesProceso = 3, .IdCapturaContable = 4,
            .FechaPoliza = #3/10/2026#, .FechaMovto = #3/10/2026#, .FechaDocumento = #3/10/2026#, .ReferenciaMovto = "CLI-01", .SerieReferencia = "A", .NumReferencia = "F-100"}
    End Function

    ''' <summary>Runs the work with a signed-in user (a journal entry records the user's initials).</summary>
    Private Shared Sub AsUser(ByVal Work As Action)
        Dim signedIn = [GLOBAL].gUsuario
        [GLOBAL].gUsuario = New Classes.CLS_USUARIO With {.Login = "ana", .Iniciales = "AN"}
        Try
            Work()
        Finally
            [GLOBAL].gUsuario = signedIn
        End Try
    End Sub

    ' J100
    <Fact>
    Public Sub JournalEntry_IsSavedWithAFolio_AlsoInsideATransaction_AndChecked()
        AsUser(Sub()
            Dim dal As New CLS_PolizaDAL()
            Dim entry As New List(Of CLS_PolizaInfo) From {Line("1100-01", 116, 0), Line("4100", 0, 100), Line("2100", 0, 16)}
            Assert.True(dal.PolizaEsValida(entry))
            Assert.False(dal.PolizaEsValida(New List(Of CLS_PolizaInfo) From {Line("1100-01", 116, 0), Line("4100", 0, 100)}))
            Assert.Throws(Of Exception)(Function() dal.PolizaEsValida(New List(Of CLS_PolizaInfo) From {Line("1100-01", -5, 0)}))

            Dim folio As String = dal.Save(entry)
            Assert.True(CInt(folio) > 0)
            Dim rows As DataTable = DataAccess.SqlHelper.ExecuteDatatable("SELECT Folio, NumMovto, Debe, Haber, YearInt, MonthInt, UsuarioMod FROM ePoliza WHERE Folio = " & CInt(folio) & " ORDER BY NumMovto", [GLOBAL].CONFIG.SystemConnectionString)
            Assert.Equal({1, 2, 3}, rows.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("NumMovto"))).ToArray())
            Assert.Equal({116D, 100D}, {CDec(rows.Rows(0)("Debe")), CDec(rows.Rows(1)("Haber"))})
            Assert.Equal({2026, 3}, {CInt(rows.Rows(0)("YearInt")), CInt(rows.Rows(0)("MonthInt"))})
            Assert.Equal("AN", rows.Rows(0)("UsuarioMod"))
            Assert.Equal(1D, dal.GetSaldoFactura("CLI-01", "F-100"))
            Assert.Equal(1D, dal.GetSaldoFactura("CLI-01", "A", "F-100"))
            Assert.Equal(0D, dal.GetSaldoFactura("CLI-01", "F-999"))

            Dim transaction As New DataAccess.CLS_SqlCommandWithTransaction([GLOBAL].CONFIG.SystemConnectionString)
            Dim second As String = dal.Save(New List(Of CLS_PolizaInfo) From {Line("1100-01", 50, 0), Line("4100", 0, 50)}, transaction)
            transaction.Transaction.Commit()
            transaction.Connection.Close()
            Assert.Equal(CInt(folio) + 1, CInt(second))
            Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM ePoliza WHERE Folio = " & CInt(second))))
            Assert.Throws(Of Exception)(Function() dal.Save(New List(Of CLS_PolizaInfo) From {Line("1100-01", 50, 0), Line("4100", 0, 10)}))
            Assert.Equal(5, CInt(Scalar("SELECT COUNT(*) FROM ePoliza WHERE YearInt = 2026")))
        End Sub)
    End Sub

    ' J101
    <Fact>
    Public Sub Balances_TrialBalanceOfAPeriod_AndYearlyBalances_AreComputedFromTheEntries()
        AsUser(Sub()
            Dim polizas As New CLS_PolizaDAL()
            Dim enero As New List(Of CLS_PolizaInfo) From {Line("1100-01", 300, 0), Line("4100", 0, 300)}
            Dim febrero As New List(Of CLS_PolizaInfo) From {Line("1100-01", 0, 120), Line("5100", 120, 0)}
            For Each item In enero.Concat(febrero)
                item.AnioProceso = 2025
            Next
            enero.ForEach(Sub(item) item.MesProceso = 1)
            febrero.ForEach(Sub(item) item.MesProceso = 2)
            polizas.Save(enero)
            polizas.Save(febrero)

            Dim dal As New CLS_SaldoDAL("eSaldo")
            For Each procedure As String In {"SP_BalanzaComprobacion", String.Empty}
                Dim balanza As DataTable = dal.BalanzaDeComprobacion(2, 2025, procedure)
                Dim banco As DataRow = balanza.Rows.Cast(Of DataRow)().Single(Function(r) CStr(r("CveCtaContable")) = "1100-01")
                Assert.Equal({300D, 0D, 120D, 180D}, {CDec(banco("SaldoInicial")), CDec(banco("Cargos")), CDec(banco("Abonos")), CDec(banco("SaldoFinal"))})
                Assert.Equal({"1100-01", "4100", "5100"}, balanza.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("CveCtaContable"))).ToArray())
            Next
            Assert.Equal(300D, CDec(dal.BalanzaDeComprobacion(1, 2025, "SP_BalanzaComprobacion").Rows(0)("SaldoFinal")))

            Assert.Equal(3, dal.BalanzaDeComprobacionCierre(2, 2025).Rows.Count)
            Assert.Equal(3, dal.BalanzaDeComprobacionCierre(2, 2025).Rows.Count)
            Dim saldos As DataTable = dal.GetSaldosInvert(dal.eSaldosHeaderTableName, 2025)
            Assert.Equal({"1100-01|180", "4100|-300", "5100|120"}, saldos.Rows.Cast(Of DataRow)().OrderBy(Function(r) CStr(r("CveCtaContable"))).Select(Function(r) r("CveCtaContable") & "|" & CDec(r("Saldo")).ToString("0")).ToArray())
            Assert.Empty(dal.GetSaldosInvert(dal.eSaldosHeaderTableName, 2024).Rows)
        End Sub)
    End Sub

End Class
