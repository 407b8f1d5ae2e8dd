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
