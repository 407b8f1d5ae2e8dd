' Reads rows of the "iQuestions" book. The constructor takes the system connection string from
' CONFIG when one is set, and GetSimpleHelpTable resolves the physical table name through
' CLS_MAESTRA on that same connection before querying it.
Namespace eBook.DataLayer.InternalBooks

Public Class CLS_ForumQuestionDAL

    Public Const BookName As String = "iQuestions"

    Dim _ConnectionString As String

#Region " Class Properties "
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal Value As String)
            Me._ConnectionString = Value
        End Set
    End Property
#End Region

    'Methods
    Public Sub New()

        If PROCNASA.[GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
            _ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
        End If

    End Sub

    Public Function GetSimpleHelpTable() As DataTable
        Dim sql As String
        Dim result As DataTable
        Dim Table As String

        Dim Dao As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
        Table = Dao.GetHeaderTableName(BookName)
        ' Only rows whose Grupo is 'fmdCustomDocumentCollection' are returned, and the table name
        ' is resolved again on every call.
        sql = "SELECT * FROM {0} Where [Grupo]='fmdCustomDocumentCollection' ORDER BY [Grupo]"
        result = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format(sql, Table), ConnectionString)

        Return result

    End Function


End Class
End Namespace
