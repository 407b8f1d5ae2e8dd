Namespace eBOOK.DataLayer
    ''' <summary>Columns every internal book's header table has.</summary>
    Public NotInheritable Class BOOK_FIELDS
        ''' <summary>The document's id: the same number as its NUM_DOC.</summary>
        Public Const Id As String = "ID"
    End Class
End Namespace
