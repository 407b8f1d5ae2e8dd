Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports Xunit

''' <summary>Common/: DBF, SQLFunctions, SQLDisconectedSchema, Functions, and the root CLS_BaseDataObject.</summary>
Public Class CommonTests

    <Fact>
    Public Sub IsValidDBFFile_AcceptsOnlyTheDbfExtensionInAnyCase()
        Assert.True(DBF.IsValidDBFFile("/tmp/CLIENTES.DBF"))
        Assert.True(DBF.IsValidDBFFile("clientes.dbf"))
        Assert.False(DBF.IsValidDBFFile("clientes.dbf.bak"))
        Assert.False(DBF.IsValidDBFFile("clientes"))
    End Sub

End Class
