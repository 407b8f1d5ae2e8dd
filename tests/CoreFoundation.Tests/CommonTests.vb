Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.PROCNASA
Imports Xunit

''' <summary>Common/: DBF, SQLFunctions, SQLDisconectedSchema, Functions, and the root CLS_BaseDataObject.</summary>
<Collection("StandIn")>
Public Class CommonTests
    ''' <summary>
    ''' xUnit injects the fixture through the collection attribute. The tests reach their databases
    ''' through it, so every class in that collection shares one server and one global
    ''' configuration.
    ''' </summary>
    Private ReadOnly Db As StandInFixture

    Public Sub New(fixture As StandInFixture)
        Db = fixture
    End Sub

    ''' <summary>
    ''' Appends the first eight hex characters of a new GUID to the name, so each call gets its own
    ''' database. The second argument is SQL that CreateDatabase runs at creation; here it creates
    ''' nothing, so each test builds its own tables.
    ''' </summary>
    Private Function NewDatabase(name As String) As String
        Return Db.CreateDatabase(name & Guid.NewGuid().ToString("N").Substring(0, 8), "SET NOCOUNT ON")
    End Function

    <Fact>
    Public Sub SQLFunctions_LastAssignedKeyAndSchemaColumnTable()
        Dim cs = NewDatabase("Keys")
        SQLDisconectedSchema.ExecuteNonQuery("CREATE TABLE FOLIOS (ID INT NOT NULL, SERIE NVARCHAR(5) NULL, FECHA DATETIME NULL)", cs)
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO FOLIOS (ID, SERIE) VALUES (7, 'A')", cs)
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO FOLIOS (ID, SERIE) VALUES (12, 'B')", cs)
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO FOLIOS (ID, SERIE) VALUES (9, 'A')", cs)

        ' The keys go in out of order (7, 12, 9), so GetLastAssignedKey returns the largest key,
        ' not the last one inserted. With the filter SERIE = 'A' the candidates are 7 and 9,
        ' giving 9. A filter that matches no row yields DBNull rather than Nothing or zero.
        Assert.Equal(12, CInt(SQLFunctions.GetLastAssignedKey("FOLIOS", "ID", Nothing, cs)))
        Assert.Equal(9, CInt(SQLFunctions.GetLastAssignedKey("FOLIOS", "ID", "SERIE = 'A'", cs)))
        Assert.True(IsDBNull(SQLFunctions.GetLastAssignedKey("FOLIOS", "ID", "SERIE = 'Z'", cs)))

        ' GetSchemaColumnTable returns an empty DataTable named after the table. Its columns keep
        ' the table's order and map INT to Integer and DATETIME to Date.
        Dim schema = SQLFunctions.GetSchemaColumnTable("FOLIOS", cs)
        Assert.Equal("FOLIOS", schema.TableName)
        Assert.Equal(0, schema.Rows.Count)
        Assert.Equal({"ID", "SERIE", "FECHA"}, schema.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal(GetType(Integer), schema.Columns("ID").DataType)
        Assert.Equal(GetType(Date), schema.Columns("FECHA").DataType)

        ' The same schema can be read through the transaction object. RollBackTransaction then
        ' ends that transaction.
        Dim tx As New DataAccess.CLS_SqlCommandWithTransaction(cs)
        Assert.Equal(3, SQLFunctions.GetSchemaColumnTable("FOLIOS", tx).Columns.Count)
        tx.RollBackTransaction()

        ' Assert.Throws matches the exact type, so an empty table name raises a plain Exception,
        ' not ArgumentException. Its message carries the Spanish text checked below.
        Dim ex = Assert.Throws(Of Exception)(Function() SQLFunctions.GetLastAssignedKey("", "ID", Nothing, cs))
        Assert.Contains("Argumento no válido", ex.Message)
    End Sub

    <Fact>
    Public Sub SQLFunctions_BackupRestoreAndServerName()
        ' The name is built here rather than through NewDatabase because the bare name is needed
        ' again for the backup, the restored "Copia" database and the server-name query.
        Dim name = "Bak" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim cs = Db.CreateDatabase(name, "CREATE TABLE NOTAS (ID INT, TEXTO NVARCHAR(50))")
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO NOTAS VALUES (1, 'uno')", cs)
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO NOTAS VALUES (2, 'dos')", cs)
        Dim bak = Path.Combine(Db.DataFolder, name & ".bak")

        ' BackupDatabase takes host, login, password and database name and reports success as a
        ' Boolean. The rows are deleted only after the backup, so the restored copy can prove it
        ' holds the earlier state.
        Assert.True(SQLFunctions.BackupDatabase(bak, Db.HostName, "sa", "standin", name))
        SQLDisconectedSchema.ExecuteNonQuery("DELETE FROM NOTAS", cs)

        ' InfoBackUpToRestore returns one row per file recorded in the backup, two for this
        ' database. RestoreDatabase takes that table together with the new name and a target
        ' folder given with a trailing directory separator.
        Dim info = SQLFunctions.InfoBackUpToRestore(bak)
        Assert.Equal(2, info.Rows.Count)
        Assert.True(SQLFunctions.RestoreDatabase(name & "Copia", bak, Db.DataFolder & Path.DirectorySeparatorChar, info))

        ' The copy still holds both notes in ID order while the source table is empty. The restore
        ' therefore produced a separate database from the backup taken before the delete.
        Dim copy = SQLDisconectedSchema.ExecuteDatatable("SELECT TEXTO FROM NOTAS ORDER BY ID", Db.ConnectionString(name & "Copia"))
        Assert.Equal({"uno", "dos"}, copy.Rows.Cast(Of DataRow).Select(Function(r) r("TEXTO").ToString()).ToArray())
        Assert.Equal(0, CInt(SQLDisconectedSchema.ExecuteScalar("SELECT COUNT(*) FROM NOTAS", cs)))

        Assert.False(String.IsNullOrEmpty(SQLFunctions.GetSQLServerName(Db.HostName, "sa", "standin", name)))
        ' A missing .bak file raises a plain Exception instead of returning an empty table.
        Assert.Throws(Of Exception)(Function() SQLFunctions.InfoBackUpToRestore(Path.Combine(Db.DataFolder, "missing.bak")))
    End Sub

    <Fact>
    Public Sub SQLDisconectedSchema_RunsQueriesAndStoredProcedures()
        Dim cs = NewDatabase("Disc")
        ' TableExists reports False before the CREATE and True right after it on the same
        ' connection string.
        Assert.False(SQLDisconectedSchema.TableExists("ARTICULOS", cs))
        SQLDisconectedSchema.ExecuteNonQuery("CREATE TABLE ARTICULOS (ID INT IDENTITY(1,1) PRIMARY KEY, NOMBRE NVARCHAR(40), PRECIO DECIMAL(10,2), ACTIVO BIT)", cs)
        Assert.True(SQLDisconectedSchema.TableExists("ARTICULOS", cs))
        ' ExecuteNonQuery returns the affected-row count: 1 for this insert and 2 for the UPDATE
        ' that touches both rows. The overload with a third argument (30) is accepted as well.
        Assert.Equal(1, SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO ARTICULOS (NOMBRE, PRECIO, ACTIVO) VALUES ('Lapiz', 2.50, 1)", cs))
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO ARTICULOS (NOMBRE, PRECIO, ACTIVO) VALUES ('Goma', 1.25, 0)", cs, 30)
        Assert.Equal(2, SQLDisconectedSchema.ExecuteNonQuery("UPDATE ARTICULOS SET PRECIO = PRECIO * 2", cs))

        Dim max As Integer, value As Integer
        ' ExecuteDatatable fills the ByRef max and value arguments, both 2 for the two rows. The
        ' price doubled from 2.50 reads back as 5, and the BIT column comes back as a Boolean.
        Dim dt = SQLDisconectedSchema.ExecuteDatatable("SELECT ID, NOMBRE, PRECIO, ACTIVO FROM ARTICULOS ORDER BY ID", cs, max, value)
        Assert.Equal(2, max)
        Assert.Equal(2, value)
        Assert.Equal(5D, CDec(dt.Rows(0)("PRECIO")))
        Assert.Equal(False, dt.Rows(1)("ACTIVO"))
        Assert.Equal("Goma", SQLDisconectedSchema.ExecuteScalar("SELECT NOMBRE FROM ARTICULOS WHERE ACTIVO = 0", cs))

        SQLDisconectedSchema.ExecuteNonQuery("CREATE PROCEDURE SP_ARTICULOS_CAROS @Minimo DECIMAL(10,2) AS SELECT NOMBRE FROM ARTICULOS WHERE PRECIO >= @Minimo ORDER BY NOMBRE", cs)
        ' Procedure parameters travel as a Hashtable from the "@"-prefixed name to the value. With
        ' @Minimo 3 only the item now priced 5 qualifies. After the value drops to 0,
        ' ExecuteStoredProcedure yields the first value of the result, "Goma", which sorts first
        ' by name.
        Dim args As New Hashtable From {{"@Minimo", 3D}}
        Dim caros = SQLDisconectedSchema.GetTableFromStoredProcedure("SP_ARTICULOS_CAROS", args, cs)
        Assert.Equal(1, caros.Rows.Count)
        Assert.Equal("Lapiz", caros.Rows(0)("NOMBRE"))
        args("@Minimo") = 0D
        Assert.Equal("Goma", SQLDisconectedSchema.ExecuteStoredProcedure("SP_ARTICULOS_CAROS", args, cs))

        ' A query on an unknown table surfaces as a plain Exception whose message still names that
        ' table.
        Dim ex = Assert.Throws(Of Exception)(Function() SQLDisconectedSchema.ExecuteDatatable("SELECT * FROM NO_EXISTE", cs))
        Assert.Contains("NO_EXISTE", ex.Message)
    End Sub

    <Fact>
    Public Sub Functions_GetDataTable_BuildsTheSelectAndCountsProgress()
        Dim cs = NewDatabase("Func")
        SQLDisconectedSchema.ExecuteNonQuery("CREATE TABLE CIUDADES (ID INT, NOMBRE NVARCHAR(40), PAIS NVARCHAR(3))", cs)
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO CIUDADES VALUES (1, 'Lima', 'PER')", cs)
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO CIUDADES VALUES (2, 'Quito', 'ECU')", cs)
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO CIUDADES VALUES (3, 'Cusco', 'PER')", cs)

        Dim value As Integer, max As Integer
        ' The column list holds a real name and a blank entry, yet the result has one column, so
        ' blank names are dropped. The filter keeps the two PER rows, and value and max both come
        ' back as 2.
        Dim dt = Functions.GetDataTable(New List(Of String) From {"NOMBRE", " "}, "CIUDADES", "PAIS = 'PER'", cs, value, max)
        Assert.Equal(2, max)
        Assert.Equal(2, value)
        Assert.Equal(1, dt.Columns.Count)
        Assert.Equal({"Lima", "Cusco"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("NOMBRE").ToString()).ToArray())
        ' Nothing as the column list selects every column (three), and Nothing as the filter
        ' applies no WHERE clause.
        Assert.Equal(3, Functions.GetDataTable(Nothing, "CIUDADES", Nothing, cs, value, max).Columns.Count)
        Assert.Equal(3, Functions.GetDataTable("SELECT * FROM CIUDADES", cs).Rows.Count)
        ' A statement that starts on a new line and ends in ORDER BY is counted as a whole.
        dt = Functions.GetDataTable(vbCrLf & "SELECT * FROM CIUDADES ORDER BY NOMBRE", cs, value, max)
        Assert.Equal(3, max)
        Assert.Equal("Cusco", dt.Rows(0)("NOMBRE"))
        ' An empty statement raises a plain Exception.
        Assert.Throws(Of Exception)(Function() Functions.GetDataTable("", cs))
    End Sub

    <Fact>
    Public Sub Corp_GroupsAndUsersComeFromDbMinetra()
        ' These rows go into the shared global DbMinetra database rather than a per-test one,
        ' which is why the user count is only checked as at least two.
        Dim cs = [GLOBAL].CONFIG_CORP.DbMinetraConnectionString
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO tbl_GROUP (DESIGNACION) VALUES ('VENTAS')", cs)
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO tbl_USUARIO (LOGIN, INICIALES, GRUPO_USUARIO) VALUES ('ana', 'AGR', 'VENTAS')", cs)
        ' The doubled quote stores a login that contains an apostrophe. GetUserByLogin then finds
        ' it when given the raw quote, so the lookup handles quoting itself.
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO tbl_USUARIO (LOGIN, INICIALES, GRUPO_USUARIO) VALUES ('o''neil', 'ONL', 'VENTAS')", cs)

        Assert.Equal("VENTAS", Corp.DataLayer.CLS_Group_DAL.GetGroupByCode("VENTAS").Clave)
        Assert.Equal("ONL", Corp.DataLayer.CLS_User_DAL.GetUserByLogin("o'neil").Iniciales)
        Assert.Equal("ana", Corp.DataLayer.CLS_User_DAL.GetUserByInitials("AGR").Login)
        Dim users = Corp.DataLayer.CLS_User_DAL.GetUsersByGroup("VENTAS")
        ' The order of GetUsersByGroup is not relied on; the initials are sorted before the
        ' comparison.
        Assert.Equal({"AGR", "ONL"}, users.Select(Function(u) u.Iniciales).OrderBy(Function(i) i).ToArray())
        Assert.True(Corp.DataLayer.CLS_User_DAL.GetAllUsers().Rows.Count >= 2)
    End Sub

    <Fact>
    Public Sub WelraviaBitacora_PushesAndReadsLogEntries()
        SQLDisconectedSchema.ExecuteNonQuery("INSERT INTO tbl_USUARIO (INICIALES) VALUES ('JPZ')", [GLOBAL].CONFIG.PassConnectionString)
        ' The new user's ID is taken as MAX(ID) straight after the insert, which holds only while
        ' nothing else inserts in between.
        Dim userId = CInt(SQLDisconectedSchema.ExecuteScalar("SELECT MAX(ID) FROM tbl_USUARIO", [GLOBAL].CONFIG.PassConnectionString))
        Dim log As New Welravia.DataLayer.CLS_Bitacora
        Dim access = Welravia.EntityObjects.CLS_BitacoraInfo.eType.Access

        ' PushBitacora returns the new entry's key, which is positive and grows with each call.
        Dim first = log.PushBitacora(userId, access, "Entrada de 'JPZ'", "CAJA-1")
        Dim second = log.PushBitacora(userId, access, "Salida", "CAJA-1")
        Assert.True(second > first AndAlso first > 0)

        ' Both entries share the user and type, yet only the one whose message contains "JPZ"
        ' comes back, so the last argument narrows the result on that text.
        Dim found = log.GetBitacora(Today.AddDays(-1), Today.AddDays(1), access, "JPZ")
        Assert.Single(found)
        Assert.Equal("Entrada de 'JPZ'", found(0).Message)
        Assert.Equal("CAJA-1", found(0).Station)
        Assert.Equal(userId, found(0).UserId)
        ' ExisteEnBitacora reports whether any entry of the type falls inside the range. A window
        ' several weeks in the past finds none.
        Assert.True(log.ExisteEnBitacora(Today.AddDays(-1), Today.AddDays(1), access))
        Assert.False(log.ExisteEnBitacora(Today.AddDays(-30), Today.AddDays(-20), access))

        ' GetSimpleReport takes the user ID as a string and returns both entries with the user's
        ' initials. Its first row carries the second entry's key in BITACORALOGS.
        Dim report = log.GetSimpleReport(Today.AddDays(-1), Today.AddDays(1), userId.ToString())
        Assert.Equal(2, report.Rows.Count)
        Assert.Equal("JPZ", report.Rows(0)("INICIALES"))
        Assert.Equal(second, CInt(report.Rows(0)("BITACORALOGS")))
    End Sub

    <Fact>
    Public Sub WelraviaBitacora_WritesOnlyWhenWelraviaCanBeReached()
        Dim log As New Welravia.DataLayer.CLS_Bitacora
        Dim access = Welravia.EntityObjects.CLS_BitacoraInfo.eType.Access
        ' Counting the Welravia log table before and after shows that exactly one of the two
        ' pushes below is stored.
        Dim before = CInt(SQLDisconectedSchema.ExecuteScalar("SELECT COUNT(*) FROM tbl_BITACORA", [GLOBAL].CONFIG.WelraviaConnectionString))
        Dim pass = [GLOBAL].CONFIG.PassConnectionString
        ' The Pass connection points at a catalogue that does not exist, with no connect retries.
        ' The push still returns a key, so writing the log does not need the Pass database.
        ' Finally restores the global so later tests see the real value.
        [GLOBAL].CONFIG.PassConnectionString = New System.Data.SqlClient.SqlConnectionStringBuilder(pass) With {.InitialCatalog = "PassQueNoExiste", .ConnectRetryCount = 0}.ConnectionString
        Try
            Assert.True(log.PushBitacora(1, access, "Entrada", "CAJA-1") > 0)
        Finally
            [GLOBAL].CONFIG.PassConnectionString = pass
        End Try
        ' Once the log's own connection string is broken, PushBitacora returns 0 instead of
        ' throwing, and the table grows by only one row.
        log.ConnectionString = New System.Data.SqlClient.SqlConnectionStringBuilder(log.ConnectionString) With {.InitialCatalog = "WelraviaQueNoExiste", .ConnectRetryCount = 0}.ConnectionString
        Assert.Equal(0, log.PushBitacora(1, access, "Entrada", "CAJA-1"))
        Assert.Equal(before + 1, CInt(SQLDisconectedSchema.ExecuteScalar("SELECT COUNT(*) FROM tbl_BITACORA", [GLOBAL].CONFIG.WelraviaConnectionString)))
    End Sub

    <Fact>
    Public Sub BaseDataObject_RunsParameterisedCommands()
        Dim data As New CLS_BaseDataObject With {.ConnectionString = NewDatabase("Base")}
        ' Each call takes SQL plus parallel arrays of parameter names and values; Nothing for both
        ' means no parameters.
        data.ExecuteNonQuery("CREATE TABLE MONEDAS (CLAVE NVARCHAR(3), NOMBRE NVARCHAR(30), TASA FLOAT)", Nothing, Nothing)
        ' 17.5 travels as a Double into the FLOAT column, and the accented name in the next insert
        ' checks NVARCHAR round-tripping.
        Assert.Equal(1, data.ExecuteNonQuery("INSERT INTO MONEDAS VALUES (@c, @n, @t)", {"@c", "@n", "@t"}, {"MXN", "Peso", 17.5}))
        data.ExecuteNonQuery("INSERT INTO MONEDAS VALUES (@c, @n, @t)", {"@c", "@n", "@t"}, {"USD", "Dólar", 1.0})

        Assert.Equal("Peso", data.ExecuteScalar("SELECT NOMBRE FROM MONEDAS WHERE CLAVE = @c", {"@c"}, {"MXN"}))
        ' A scalar query that matches no row gives Nothing, not DBNull.
        Assert.Null(data.ExecuteScalar("SELECT NOMBRE FROM MONEDAS WHERE CLAVE = @c", {"@c"}, {"EUR"}))
        ' Rows come back ordered by CLAVE, so MXN with 17.5 precedes USD.
        Dim dt = data.ExecuteDatatable("SELECT CLAVE, TASA FROM MONEDAS WHERE TASA > @t ORDER BY CLAVE", {"@t"}, {0.5})
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal(17.5, CDbl(dt.Rows(0)("TASA")))
        ' Names and values of other lengths add no parameter, so the command fails on the undeclared one.
        Assert.ThrowsAny(Of Exception)(Function() data.ExecuteScalar("SELECT NOMBRE FROM MONEDAS WHERE CLAVE = @c", {"@c"}, {}))
    End Sub

End Class

''' <summary>Common/ rules that need no database.</summary>
Public Class CommonFileTests

    <Fact>
    Public Sub IsValidDBFFile_AcceptsOnlyTheDbfExtensionInAnyCase()
        ' Only the extension is checked, in any letter case, and the file need not exist. A name
        ' with a further extension after ".dbf", or with no extension at all, fails.
        Assert.True(DBF.IsValidDBFFile("/tmp/CLIENTES.DBF"))
        Assert.True(DBF.IsValidDBFFile("clientes.dbf"))
        Assert.False(DBF.IsValidDBFFile("clientes.dbf.bak"))
        Assert.False(DBF.IsValidDBFFile("clientes"))
    End Sub

End Class
