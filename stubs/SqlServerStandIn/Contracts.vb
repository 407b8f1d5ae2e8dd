' Stand-in for Microsoft SQL Server: the contract between the TDS listener (Tds*.vb) and the
' T-SQL engine that keeps each database in its own SQLite file (Engine*.vb).
Imports System.Collections.Generic

Namespace SqlServerStandIn

    ''' <summary>T-SQL types the listener can put on the wire.</summary>
    Public Enum TsqlType
        Int
        BigInt
        SmallInt
        TinyInt
        Bit
        [Decimal]
        Float
        Real
        Money
        DateTime
        [Date]
        NVarChar
        VarChar
        NText
        Text
        VarBinary
        Image
        UniqueIdentifier
        DateTime2
    End Enum

    Public Class ColumnInfo
        Public Property Name As String
        Public Property Type As TsqlType
        ''' <summary>Characters for the string types, bytes for the binary ones; -1 for MAX.</summary>
        Public Property Length As Integer = -1
        Public Property Precision As Byte = 18
        Public Property Scale As Byte = 0
        Public Property Nullable As Boolean = True
        Public Property IsIdentity As Boolean
        ''' <summary>
        ''' Optional (added by the listener's side): the table the column comes from, Nothing for an expression.
        ''' When any column has it, TABNAME/COLINFO go with the result set, as SQL Server sends them for
        ''' CommandBehavior.KeyInfo (SET NO_BROWSETABLE ON); SqlCommandBuilder and FillSchema need them.
        ''' </summary>
        Public Property BaseTable As String
        ''' <summary>Optional: the column's name in BaseTable when the result names it otherwise (an alias).</summary>
        Public Property BaseColumn As String
        ''' <summary>Optional: the column is (part of) BaseTable's primary key.</summary>
        Public Property IsKey As Boolean
    End Class

    ''' <summary>One parameter of an RPC request (sp_executesql or a procedure call).</summary>
    Public Class ParamValue
        ''' <summary>Name with its leading @, or empty for a positional parameter.</summary>
        Public Property Name As String
        Public Property Type As TsqlType
        ''' <summary>.NET value (Integer, Long, Decimal, Double, String, Date, Boolean, Byte(), Guid) or Nothing/DBNull for NULL.</summary>
        Public Property Value As Object
        Public Property IsOutput As Boolean
    End Class

    Public MustInherit Class ResultItem
    End Class

    ''' <summary>A result set: sent as COLMETADATA + ROWs + DONE(count).</summary>
    Public Class ResultSet
        Inherits ResultItem
        Public Property Columns As New List(Of ColumnInfo)
        ''' <summary>Row values in the columns' .NET types, or DBNull.Value/Nothing for NULL.</summary>
        Public Property Rows As New List(Of Object())
    End Class

    ''' <summary>A statement that changed rows (INSERT/UPDATE/DELETE): DONE with the count.</summary>
    Public Class RowCountResult
        Inherits ResultItem
        Public Property Count As Integer
    End Class

    ''' <summary>A PRINT or informational message.</summary>
    Public Class InfoMessage
        Inherits ResultItem
        Public Property Message As String
    End Class

    ''' <summary>A failed statement: sent as an ERROR token; SqlClient raises SqlException.</summary>
    Public Class ErrorResult
        Inherits ResultItem
        Public Property Number As Integer = 50000
        Public Property Severity As Byte = 16
        Public Property Message As String
    End Class

    ''' <summary>Return status of a procedure call (RETURNSTATUS token).</summary>
    Public Class ReturnStatusResult
        Inherits ResultItem
        Public Property Status As Integer
    End Class

    ''' <summary>An output parameter's value after a procedure call (RETURNVALUE token).</summary>
    Public Class OutputParamResult
        Inherits ResultItem
        Public Property Name As String
        Public Property Type As TsqlType
        Public Property Value As Object
    End Class

    ''' <summary>
    ''' One client connection's state in the engine: current database, open transaction, temporary
    ''' tables, SET options. The listener makes one per TDS connection and disposes it when the
    ''' connection closes.
    ''' </summary>
    Public Interface ISqlSession
        Inherits IDisposable
        ReadOnly Property CurrentDatabase As String
        ''' <summary>Opens (creating when missing) the database named in the login.</summary>
        Sub UseDatabase(name As String)
        ''' <summary>Runs a T-SQL batch (no GO lines), with the parameters of sp_executesql when given.</summary>
        Function ExecuteBatch(sql As String, parameters As IList(Of ParamValue)) As IList(Of ResultItem)
        ''' <summary>Runs a stored procedure by name (RPC with CommandType.StoredProcedure).</summary>
        Function ExecuteProcedure(name As String, parameters As IList(Of ParamValue)) As IList(Of ResultItem)
        ''' <summary>True while a transaction is open (for the ENVCHANGE the listener sends).</summary>
        ReadOnly Property InTransaction As Boolean
        Sub BeginTransaction()
        Sub CommitTransaction()
        Sub RollbackTransaction()
    End Interface

End Namespace
