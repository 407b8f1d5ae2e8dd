Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.CHK_NET.DataLayer
Imports LORVAVEX.PROCNASA
Imports SqlServerStandIn
Imports Xunit

''' <summary>
''' Starts the SQL Server stand-in in-process on a free port with a fresh data folder, creates the
''' four databases from the create scripts (through ModGlobal) and points [GLOBAL].CONFIG and
''' CONFIG_CORP at them. Every database test joins the "StandIn" collection.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public ReadOnly Server As StandInServer
    Public ReadOnly DataFolder As String

    Public Sub New()
        DataFolder = Path.Combine(Path.GetTempPath(), "cf-standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(DataFolder)
        Server = New StandInServer(0, DataFolder)
        Server.Start()
        [GLOBAL].CONFIG = New BusinessLayer.CLS_Config99 With {
            .Server = HostName, .Username = "sa", .Password = "standin",
            .DbSystem = "eBook", .DbPass = "Pass",
            .SystemConnectionString = CreateDatabase("eBook", ModGlobal.eBookCreateDatabaseScript),
            .PassConnectionString = CreateDatabase("Pass", ModGlobal.PassCreateDatabaseScript),
            .WelraviaConnectionString = CreateDatabase("Welravia", ModGlobal.WelraviaCreateDatabaseScript)}
        [GLOBAL].CONFIG.CONN_STRING_BOOK = [GLOBAL].CONFIG.SystemConnectionString
        [GLOBAL].CONFIG.CONN_STRING_PASS = [GLOBAL].CONFIG.PassConnectionString
        [GLOBAL].CONFIG_CORP = New BusinessLayer.CLS_ConfigCorp With {
            .DbMinetraServer = HostName,
            .DbMinetraConnectionString = CreateDatabase("DbMinetra", ModGlobal.MinetraCreateDatabaseScript)}
    End Sub

    Public ReadOnly Property HostName As String
        Get
            Return "127.0.0.1," & Server.Port
        End Get
    End Property

    Public Function ConnectionString(database As String) As String
        Return DataAccess.SqlHelper.BuildSQLConnectionString(HostName, "sa", "standin", database)
    End Function

    ''' <summary>Creates a fresh database and runs its create script; returns its connection string.</summary>
    Public Function CreateDatabase(name As String, script As String) As String
        DataAccess.SqlHelper.ExecuteNonQuery("CREATE DATABASE [" & name & "]", ConnectionString("master"))
        Dim cs As String = ConnectionString(name)
        DataAccess.SqlHelper.ExecuteNonQuery(script, cs)
        Return cs
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        System.Data.SqlClient.SqlConnection.ClearAllPools()
        Server.Stop()
        Try
            Directory.Delete(DataFolder, True)
        Catch
        End Try
    End Sub
End Class

<CollectionDefinition("StandIn")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class

''' <summary>Statements the tests run directly on the stand-in.</summary>
Public Module StandInSql
    ''' <summary>Runs one statement with @p0, @p1... bound to the values; gives the first column of the first row.</summary>
    Public Function ExecOn(cs As String, sql As String, ParamArray values() As Object) As Object
        Using connection As New System.Data.SqlClient.SqlConnection(cs), command As New System.Data.SqlClient.SqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>ExecOn the System database.</summary>
    Public Function Exec(sql As String, ParamArray values() As Object) As Object
        Return ExecOn([GLOBAL].CONFIG.SystemConnectionString, sql, values)
    End Function
End Module
