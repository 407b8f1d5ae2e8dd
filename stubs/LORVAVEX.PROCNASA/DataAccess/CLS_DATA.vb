' Stand-in for the maker's PROCNASA library: DataAccess.CLS_DATA, a connection, a free command and a
' SqlDataAdapter whose insert, update and delete commands a SqlCommandBuilder derives from the
' select (so their parameters carry SourceColumn).
Imports System.Data
Imports System.Data.SqlClient

Namespace DataAccess

    Public Class CLS_DATA

        Private ReadOnly m_ConnectionString As String
        Private m_Connection As SqlConnection
        Private m_Command As SqlCommand
        Private m_DataAdapter As SqlDataAdapter
        Private m_Builder As SqlCommandBuilder

        Public Sub New(ByVal ConnectionString As String)
            m_ConnectionString = ConnectionString
            SetConnection_()
        End Sub

        ''' <summary>The connection (not opened here).</summary>
        Public ReadOnly Property Connection As SqlConnection
            Get
                Return m_Connection
            End Get
        End Property

        ''' <summary>A command for the caller's own text and parameters.</summary>
        Public ReadOnly Property Command As SqlCommand
            Get
                Return m_Command
            End Get
        End Property

        ''' <summary>The adapter set by SetDataAdapter_.</summary>
        Public ReadOnly Property DataAdapter As SqlDataAdapter
            Get
                Return m_DataAdapter
            End Get
        End Property

        ''' <summary>A new connection for the connection string and a new command on it.</summary>
        Public Sub SetConnection_()
            m_Connection = New SqlConnection(m_ConnectionString)
            m_Command = New SqlCommand() With {.Connection = m_Connection}
        End Sub

        ''' <summary>
        ''' An adapter for the SELECT on Connection. Its InsertCommand is generated now (callers read
        ''' and rewrite it); the builder generates the update and delete commands when Update needs
        ''' them.
        ''' </summary>
        Public Sub SetDataAdapter_(ByVal SelectSql As String)
            m_DataAdapter = New SqlDataAdapter(New SqlCommand(SelectSql, m_Connection))
            m_Builder = New SqlCommandBuilder(m_DataAdapter)
            Try
                m_DataAdapter.InsertCommand = m_Builder.GetInsertCommand()
            Catch ex As InvalidOperationException
                ' A select the builder cannot derive commands from (joins, expressions) still fills.
            End Try
        End Sub

    End Class

End Namespace
