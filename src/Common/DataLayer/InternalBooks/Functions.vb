Namespace Common.DataLayer.InternalBooks
    ''' <summary>
    ''' The book engine under the path InternalBooks/CLS_BookTreeStructCfg reaches it by
    ''' (Common.DataLayer.InternalBooks.Functions): hands every call on to eBOOK.DataLayer.Functions.
    ''' </summary>
    Public Module Functions

        ''' <summary>
        ''' Passes every argument unchanged, so Nothing for Details or ConnectionString reaches
        ''' eBOOK.DataLayer.Functions as is, and its result is returned.
        ''' </summary>
        Public Function InsertinBook(ByVal BookName As String, ByVal Header As List(Of CLS_FieldValues), Optional ByVal Details As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal ConnectionString As String = Nothing) As Integer
            Return eBOOK.DataLayer.Functions.InsertinBook(BookName, Header, Details, ConnectionString)
        End Function

        ''' <summary>
        ''' Id sits between Details and ConnectionString and defaults to 0; both go on unchanged.
        ''' </summary>
        Public Function UpdateinBook(ByVal BookName As String, ByVal Header As List(Of CLS_FieldValues), Optional ByVal Details As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal Id As Long = 0, Optional ByVal ConnectionString As String = Nothing) As Integer
            Return eBOOK.DataLayer.Functions.UpdateinBook(BookName, Header, Details, Id, ConnectionString)
        End Function

    End Module
End Namespace
