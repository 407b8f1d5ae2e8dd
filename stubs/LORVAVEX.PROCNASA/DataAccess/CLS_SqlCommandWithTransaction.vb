' Stand-in for the maker's PROCNASA library: DataAccess.CLS_SqlCommandWithTransaction, an open
' connection with one ReadCommitted transaction that several commands share. Its owner commits
' through .Transaction and closes .Connection; RollBackTransaction undoes the work and closes it.
Imports System.Data
Imports System.Data.SqlClient

Namespace DataAccess

    Public Class CLS_SqlCommandWithTransaction

        Private ReadOnly m_Connection As SqlConnection
        Private ReadOnly m_Transaction As SqlTransaction

        ''' <summary>Opens a connection with cs and begins its transaction.</summary>
        Public Sub New(ByVal ConnectionString As String)
            m_Connection = New SqlConnection(ConnectionString)
            m_Connection.Open()
            m_Transaction = m_Connection.BeginTransaction(IsolationLevel.ReadCommitted)
        End Sub

        Public ReadOnly Property Connection As SqlConnection
            Get
                Return m_Connection
            End Get
        End Property

        Public ReadOnly Property Transaction As SqlTransaction
            Get
                Return m_Transaction
            End Get
        End Property

        ''' <summary>The first result set of the SQL, read inside the transaction; never Nothing.</summary>
        Public Function ExecuteDatable(ByVal Sql As String) As DataTable
            Dim table As New DataTable
            Using command As New SqlCommand(Sql, m_Connection, m_Transaction), adapter As New SqlDataAdapter(command)
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>First column of the first row, inside the transaction; Nothing for no row or a NULL.</summary>
        Public Function ExecuteScalar(ByVal Sql As String) As Object
            Using command As New SqlCommand(Sql, m_Connection, m_Transaction)
                Dim value As Object = command.ExecuteScalar()
                If IsDBNull(value) Then Return Nothing
                Return value
            End Using
        End Function

        ''' <summary>Rolls the transaction back (when still pending) and closes the connection.</summary>
        Public Sub RollBackTransaction()
            If m_Transaction.Connection IsNot Nothing Then m_Transaction.Rollback()
            m_Connection.Close()
        End Sub

    End Class

End Namespace
