' Holds the book name and connection string for the task list book.
Namespace eBook.DataLayer.InternalBooks
Public Class CLS_TaskList

    Public Const BookName As String = "iTaskList"
    Property ConnectionString As String

End Class
End Namespace
