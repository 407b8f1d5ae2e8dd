Namespace Common.DataLayer.DataAccess.SQL
    ''' <summary>
    ''' SQL statements that callers complete with their own WHERE clause (SQL.&lt;name&gt;).
    ''' </summary>
    Public Module SQLStatements
        ''' <summary>Removes task-list steps; Welravia's CLS_TASKLIST_DET.ClearItems appends the WHERE.</summary>
        Public Const SQL_TASKLIST_DET_Delete As String = "DELETE FROM TASKLIST_DET"
    End Module
End Namespace
