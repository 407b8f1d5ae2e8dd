' Reads active rows of the "iForumTopic" book. The connection string comes from CONFIG when the
' constructor finds one, or else from the caller through ConnectionString. GetSimpleHelpTable
' resolves the physical table name with CLS_MAESTRA on that same connection before it queries.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums

Namespace eBook.DataLayer.InternalBooks

Public Class CLS_ForumTopic

    Public Const BookName As String = "iForumTopic"

    Dim _ConnectionString As String

#Region "Class Properties"
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal Value As String)
            Me._ConnectionString = Value
        End Set
    End Property
#End Region

    Public Sub New()

        ' Without a configured system connection string, ConnectionString stays Nothing until the
        ' caller sets it, and it must be set before GetSimpleHelpTable runs.
        If PROCNASA.[GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub

    Public Function GetSimpleHelpTable() As DataTable

        Dim Dao As New eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}
        Dim Table As String
        Table = Dao.GetHeaderTableName(BookName)
        ' An unresolved book name stops the call with an exception naming the book, before any
        ' query is sent.
        If String.IsNullOrEmpty(Table) Then
            Throw New Exception(String.Format("La entidad '{0}' no esta definida en la base de datos", BookName))
        End If
        ' Only rows with status 1 are returned, ordered by group.
        Dim sql As String = "SELECT * FROM {0} Where [status]=1 ORDER BY [group] "
        Dim Result As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format(sql, Table), ConnectionString)
        Return Result

    End Function

End Class
End Namespace
