Namespace eBOOK.DataLayer.Datasets
    ''' <summary>Columns of a book's header table that CLS_BookDataset fills on new rows.</summary>
    Partial Public Class CLS_BookDataset
        ''' <summary>Id of the book the row belongs to.</summary>
        Private Const ID_BIBLIOTECA As String = "ID_BIBLIOTECA"
        ''' <summary>Officer (user) in charge of the row.</summary>
        Private Const ID_FUNCIONARIO As String = "ID_FUNCIONARIO"
        ''' <summary>Reviewer of the row.</summary>
        Private Const ID_REVISOR As String = "ID_REVISOR"
        ''' <summary>1 while the row is active.</summary>
        Private Const ACTIVO As String = "ACTIVO"
        ''' <summary>Optional GUID that identifies the row everywhere.</summary>
        Private Const ID_GUID As String = "ID_GUID"
    End Class
End Namespace
