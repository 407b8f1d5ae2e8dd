Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One stored database-connection profile (book iDBConnection), as InternalBooks/CLS_DatabaseConnection reads and writes it. Column names are the property names.</summary>
    Public Class CLS_DatabaseConnectionInfo
        ''' <summary>Kind of database server, stored as its number.</summary>
        Public Enum eDatabaseType
            SQL_Server
        End Enum

        Public Property Id As Integer
        Public Property DatabaseType As eDatabaseType
        Public Property Server As String = String.Empty
        Public Property Database As String = String.Empty
        Public Property UserName As String = String.Empty
        Public Property Password As String = String.Empty
        Public Property ProgramName As String = String.Empty
        Public Property ProgramSectionName As String = String.Empty
    End Class
End Namespace
