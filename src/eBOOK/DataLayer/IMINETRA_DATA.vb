Namespace eBOOK.DataLayer
    ''' <summary>
    ''' A data object that writes itself: Insert and Update return the row's id or count,
    ''' DeleteLogic marks it deleted.
    ''' </summary>
    Public Interface IMINETRA_DATA
        Function Insert() As Integer
        Function Update() As Integer
        Function DeleteLogic() As Integer
    End Interface
End Namespace
