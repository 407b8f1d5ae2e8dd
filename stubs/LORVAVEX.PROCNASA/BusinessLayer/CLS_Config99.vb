' Stand-in for the maker's PROCNASA library: BusinessLayer.CLS_Config99, the type of [GLOBAL].CONFIG
' (connection strings and settings of the running project, set by the host).
Namespace BusinessLayer

    Public Class CLS_Config99

        ''' <summary>Connection string of the System (eBook) database.</summary>
        Public Property SystemConnectionString As String = String.Empty

        ''' <summary>Connection string of the Welravia database.</summary>
        Public Property WelraviaConnectionString As String = String.Empty

        ''' <summary>Connection string of the Pass database.</summary>
        Public Property PassConnectionString As String = String.Empty

        ''' <summary>The System (eBook) database's connection string under its other name.</summary>
        Public Property CONN_STRING_BOOK As String
            Get
                Return SystemConnectionString
            End Get
            Set(value As String)
                SystemConnectionString = value
            End Set
        End Property

        ''' <summary>The Pass database's connection string under its other name.</summary>
        Public Property CONN_STRING_PASS As String
            Get
                Return PassConnectionString
            End Get
            Set(value As String)
                PassConnectionString = value
            End Set
        End Property

        ''' <summary>Name of the GUID column that identifies a row of a document table.</summary>
        Public Property ID_DATABASEOBJECT As String = String.Empty

        ''' <summary>SQL Server instance, login and password used to reach the master database.</summary>
        Public Property Server As String = String.Empty
        Public Property Username As String = String.Empty
        Public Property Password As String = String.Empty

        ''' <summary>Name of the Pass database (used as a prefix: {DbPass}.dbo.table).</summary>
        Public Property DbPass As String = String.Empty

        ''' <summary>Name of the System database.</summary>
        Public Property DbSystem As String = String.Empty

        Public Property LicenseSerial As String = String.Empty
        Public Property ProjectCode As String = String.Empty

        ''' <summary>Book that holds the active users.</summary>
        Public Property ActiveUsersBook As String = "ActiveUsers"

        ''' <summary>Column names of the active-users book.</summary>
        Public Property ActiveUsersFields As New CLS_ActiveUsersFields

    End Class

    ''' <summary>Column names of the active-users book (CLS_Config99.ActiveUsersFields).</summary>
    Public Class CLS_ActiveUsersFields
        Public Property UserName As String = "NOMBRE_USUARIO"
        Public Property StartDate As String = "FECHA_INICIO"
        Public Property Division As String = "SECCION"
        Public Property ID_CAPTURA As String = "ID_CAPTURA"
    End Class

End Namespace
