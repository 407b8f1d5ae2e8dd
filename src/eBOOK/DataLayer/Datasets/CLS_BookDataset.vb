Imports System.ComponentModel
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Datasets
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Entities
Imports LORVAVEX.PROCNASA.GLOBAL


Namespace eBOOK.DataLayer.Datasets
''' <summary>
''' Keeps one book's header rows in HeaderTable, and the adapter bt that can write them back. Every
''' constructor first settles ConnectionString and then calls a LoadDataBook overload. A book name
''' is turned into an id through CLS_Conf_Bloq.GetBookId. An empty filter or order is passed as
''' String.Empty, which adds no AND or ORDER BY clause.
''' </summary>
Public Class CLS_BookDataset

    ''' <summary>
    ''' Created only by LoadDataBook. FillTable and both Update overloads reuse it, so it needs a
    ''' constructor to have run without error.
    ''' </summary>
    Private bt As SqlDataAdapter
    Private oConnection As SqlConnection

#Region "CONSTRUCTORS"

    Public Sub New(ByVal BookId As Integer)
        Call SetConnectionString()
        Call LoadDataBook(BookId, String.Empty, String.Empty)
    End Sub

    Public Sub New(ByVal BookId As Integer, ByVal DesiredFilter As String)
        Call SetConnectionString()
        Call LoadDataBook(BookId, DesiredFilter, String.Empty)
    End Sub

    Public Sub New(ByVal BookName As String)
        Call SetConnectionString()
        Call LoadDataBook(New CLS_Conf_Bloq().GetBookId(BookName), String.Empty, String.Empty)
    End Sub

    Public Sub New(ByVal BookName As String, ByVal DesiredFilter As String)
        Call SetConnectionString()
        Call LoadDataBook(New CLS_Conf_Bloq().GetBookId(BookName), DesiredFilter, String.Empty)
    End Sub

    Public Sub New(ByVal BookId As Integer, ByVal DesiredFilter As String, ByVal OrderString As String)
        Call SetConnectionString()
        Call LoadDataBook(BookId, DesiredFilter, OrderString)
    End Sub

    Public Sub New(ByVal BookName As String, ByVal DesiredFilter As String, ByVal OrderString As String)
        Call SetConnectionString()
        Call LoadDataBook(New CLS_Conf_Bloq().GetBookId(BookName), DesiredFilter, OrderString)
    End Sub

    ''' <summary>
    ''' ConnectionString is assigned before SetConnectionString, so the given string is kept unless
    ''' it is Nothing or blank. In that case CONFIG.SystemConnectionString is used.
    ''' </summary>
    Public Sub New(ByVal BookId As Integer, ByVal DesiredFilter As String, ByVal OrderString As String, ByVal pConnectionString As String)
        Me.ConnectionString = pConnectionString
        Call SetConnectionString()
        Call LoadDataBook(BookId, DesiredFilter, OrderString)
    End Sub

    Public Sub New(ByVal BookName As String, ByVal DesiredFilter As String, ByVal OrderString As String, ByVal pConnectionString As String)
        Me.ConnectionString = pConnectionString
        Call SetConnectionString()
        ' Unlike the shorter name constructors, this one looks up the book id with the supplied
        ' connection string rather than a parameterless CLS_Conf_Bloq.
        Dim oConf_Bloq As New CLS_Conf_Bloq(pConnectionString)
        Dim BookId As Integer = oConf_Bloq.GetBookId(BookName, pConnectionString)
        Call LoadDataBook(BookId, DesiredFilter, OrderString)
    End Sub

    Public Sub New(ByVal BookName As String, ByVal DesiredFilter As String, ByVal Transaction As CLS_SqlCommandWithTransaction)
        Call SetConnectionString()
        ' The id lookup runs under the caller's transaction. The load then uses the transaction
        ' overload, so reading and later saving can share that transaction.
        Dim oConf_Bloq As New CLS_Conf_Bloq With {.Transaction = Transaction}
        Dim BookId As Integer = oConf_Bloq.GetBookId(BookName)
        Call LoadDataBook(BookId, DesiredFilter, String.Empty, Transaction)
    End Sub

    ''' <summary>
    ''' Builds "SELECT * FROM &lt;table&gt; WHERE 1=1 [AND filter] AND FECHA_CANCELACION IS NULL
    ''' [ORDER BY order]", so only rows without a cancellation date are loaded. The "1=1" lets the
    ''' optional filter always start with AND. For example, filter "ACTIVO=1" and order "ID" on
    ''' table T give "SELECT * FROM T WHERE 1=1  AND ACTIVO=1 AND FECHA_CANCELACION IS NULL ORDER BY
    ''' ID". DesiredFilter and OrderString are placed into the text as given, so they must be valid
    ''' SQL fragments.
    ''' </summary>
    Private Sub LoadDataBook(ByVal BookId As Integer, ByVal DesiredFilter As String, ByVal OrderString As String)
        Try
            Me.TableName = GetHeaderTableName(BookId, Me.ConnectionString)

            Dim Sql As New System.Text.StringBuilder()
            Sql.AppendFormat("SELECT * FROM {0}", Me.TableName)
            Sql.AppendFormat(" WHERE 1=1 {0}", IIf(Not String.IsNullOrEmpty(DesiredFilter), String.Format(" AND {0}", DesiredFilter), String.Empty))
            Sql.Append(" AND FECHA_CANCELACION IS NULL")
            If Not String.IsNullOrEmpty(OrderString) Then Sql.Append(String.Format(" ORDER BY {0}", OrderString))
            ' When SqlHelper.CHKConnections is set, the select runs on the connection and
            ' transaction returned by GetCHKConnections. Otherwise the adapter opens and closes
            ' its own connection from the string.
            If (SqlHelper.CHKConnections IsNot Nothing) Then
                Dim CnxsCollection = SqlHelper.GetCHKConnections(Me.ConnectionString)
                Dim Cmd As New SqlCommand(Sql.ToString(), CnxsCollection.Item1, CnxsCollection.Item2)
                Me.bt = New SqlDataAdapter(Cmd)
            Else
                Me.bt = New SqlDataAdapter(Sql.ToString(), Me.ConnectionString)
            End If
            ' SqlCommandBuilder derives insert, update and delete commands from the select. The
            ' brackets quote column names that contain spaces or reserved words. The True argument
            ' names parameters after columns. CommandTimeout 0 removes the time limit.
            Using cb As New SqlCommandBuilder(Me.bt)
                cb.QuotePrefix = "["
                cb.QuoteSuffix = "]"
                Me.bt.SelectCommand.CommandTimeout = 0
                Me.bt.InsertCommand = CLS_BookDataAdapter.GetBookInsertCommand(cb.GetInsertCommand(True))
                Me.bt.InsertCommand.CommandTimeout = 0
                ' The delete command is the only one that also receives the table name.
                Me.bt.DeleteCommand = CLS_BookDataAdapter.GetBookDeleteCommand(Me.TableName, cb.GetDeleteCommand(True))
                Me.bt.UpdateCommand = CLS_BookDataAdapter.GetBookUpdateCommand(cb.GetUpdateCommand(True))
                Me.HeaderTable = New DataTable("HEADER")
                Me.bt.Fill(Me.HeaderTable)
                ' New rows default to this book's id, zero for the two id columns and 1 for
                ' ACTIVO. These columns must exist: Columns(name) returns Nothing for an unknown
                ' name, and setting DefaultValue on it throws, which the Catch reports.
                Me.HeaderTable.Columns(ID_BIBLIOTECA).DefaultValue = BookId
                Me.HeaderTable.Columns(ID_FUNCIONARIO).DefaultValue = 0
                Me.HeaderTable.Columns(ID_REVISOR).DefaultValue = 0
                Me.HeaderTable.Columns(ACTIVO).DefaultValue = 1
                ' A GUID is assigned as each row is created, but only if the table has that
                ' column. Update assigns a fresh GUID again to added rows.
                If HeaderTable.Columns.Contains(ID_GUID) Then
                    AddHandler Me.HeaderTable.TableNewRow, Sub(sender, e) e.Row(ID_GUID) = System.Guid.NewGuid
                End If
            End Using
        Catch ex As Exception
            ' The failure is written to the console and rethrown as a plain Exception with the
            ' table name and the original message. The original exception is not attached as
            ' InnerException.
            Dim sMsgUsr As String = String.Format("Error al carga los libros de la base de datos-Tabla:[{0}].:::.[{1}]", Me.TableName, ex.Message)
            Console.WriteLine(sMsgUsr)
            Throw New Exception(sMsgUsr)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same query as the other overload. Here the table name is read through the
    ''' transaction, the SQL text is written to the console, and the select and all three change
    ''' commands are bound to Transaction.Transaction.
    ''' </summary>
    Private Sub LoadDataBook(ByVal BookId As Integer, ByVal DesiredFilter As String, ByVal OrderString As String, ByVal Transaction As CLS_SqlCommandWithTransaction)
        Try
            Me.TableName = GetHeaderTableName(BookId, Transaction)

            Dim Sql As New System.Text.StringBuilder()
            Sql.AppendFormat("SELECT * FROM {0}", Me.TableName)
            Sql.AppendFormat(" WHERE 1=1 {0}", IIf(Not String.IsNullOrEmpty(DesiredFilter), String.Format(" AND {0}", DesiredFilter), String.Empty))
            Sql.Append(" AND FECHA_CANCELACION IS NULL")
            If Not String.IsNullOrEmpty(OrderString) Then Sql.Append(String.Format(" ORDER BY {0}", OrderString))
            Console.WriteLine(Sql.ToString())
            Dim Cmd As New SqlCommand(Sql.ToString(), Transaction.Transaction.Connection, Transaction.Transaction)
            Me.bt = New SqlDataAdapter(Cmd)
            Using cb As New SqlCommandBuilder(Me.bt)
                cb.QuotePrefix = "["
                cb.QuoteSuffix = "]"
                Me.bt.SelectCommand.CommandTimeout = 0
                Me.bt.SelectCommand.Transaction = Transaction.Transaction
                Me.bt.InsertCommand = CLS_BookDataAdapter.GetBookInsertCommand(cb.GetInsertCommand(True))
                Me.bt.InsertCommand.CommandTimeout = 0
                Me.bt.InsertCommand.Transaction = Transaction.Transaction
                Me.bt.DeleteCommand = CLS_BookDataAdapter.GetBookDeleteCommand(Me.TableName, cb.GetDeleteCommand(True))
                Me.bt.DeleteCommand.Transaction = Transaction.Transaction
                Me.bt.UpdateCommand = CLS_BookDataAdapter.GetBookUpdateCommand(cb.GetUpdateCommand(True))
                Me.bt.UpdateCommand.Transaction = Transaction.Transaction
                Me.HeaderTable = New DataTable("HEADER")
                Me.bt.Fill(Me.HeaderTable)
                Me.HeaderTable.Columns(ID_BIBLIOTECA).DefaultValue = BookId
                Me.HeaderTable.Columns(ID_FUNCIONARIO).DefaultValue = 0
                Me.HeaderTable.Columns(ID_REVISOR).DefaultValue = 0
                Me.HeaderTable.Columns(ACTIVO).DefaultValue = 1
                If HeaderTable.Columns.Contains(ID_GUID) Then
                    AddHandler Me.HeaderTable.TableNewRow, Sub(sender, e) e.Row(ID_GUID) = System.Guid.NewGuid
                End If
            End Using
        Catch ex As Exception
            Dim sMsgUsr As String = String.Format("Error al carga los libros de la base de datos-Tabla:[{0}].:::.[{1}]", Me.TableName, ex.Message)
            Console.WriteLine(sMsgUsr)
            Throw New Exception(sMsgUsr)
        End Try
    End Sub


#End Region


#Region "PROPERTIES"

    ''' <summary>
    ''' Rows loaded by LoadDataBook or FillTable. Added, changed and deleted rows here are what
    ''' Update sends to the database.
    ''' </summary>
    Public Property HeaderTable() As DataTable
    ''' <summary>
    ''' Resolved from the book id by GetHeaderTableName; it is also used in every error message.
    ''' </summary>
    Public Property TableName() As String
    Public Property ConnectionString() As String

#End Region

#Region "PUBLIC FUNCTIONS"

    ''' <summary>
    ''' Does nothing until a constructor has loaded the table. The new select has no ORDER BY, so a
    ''' constructor's ordering is lost. Clear and AcceptChanges discard any unsaved edits, leaving
    ''' every row Unchanged. A Nothing filter fails at Trim and is reported through the Catch.
    ''' </summary>
    Public Sub FillTable(ByVal predefinedFilter As String)
        Try
            If Not String.IsNullOrEmpty(Me.TableName) AndAlso Me.HeaderTable IsNot Nothing Then
                ' A blank filter such as "  " trims to empty and adds no AND clause. Only the
                ' select text changes; the derived change commands stay as built.
                Me.bt.SelectCommand.CommandText = String.Format("SELECT * FROM {0} WHERE 1=1 {1} AND FECHA_CANCELACION IS NULL", Me.TableName, IIf(predefinedFilter.Trim() <> String.Empty, " AND " & predefinedFilter, String.Empty))
                Me.HeaderTable.Clear()
                Me.bt.Fill(Me.HeaderTable)
                Me.HeaderTable.AcceptChanges()
            End If
        Catch ex As Exception
            Dim sMsgUsr As String = String.Format("Error al llenar la tabla del libro-Tabla:[{0}].:::.[{1}]", Me.TableName, ex.Message)
            Console.WriteLine(sMsgUsr)
            Throw New Exception(sMsgUsr)
        End Try
    End Sub

    ''' <summary>
    ''' Fails at once if no user is signed in. It stamps audit columns on added and modified rows,
    ''' then sends all changes through bt on one connection and transaction.
    ''' </summary>
    Public Sub Update()
        Dim Cnn As SqlConnection
        Dim Trans As SqlTransaction
        Dim ErrorMessage As String = String.Empty
        Try
            If gUsuario Is Nothing Then
                Throw New Exception("No hay un usuario firmado para guardar los cambios del libro.")
            End If
            ' The empty filter and sort return every row in the given state. Deleted rows are
            ' never stamped.
            Dim Rows As DataRow() = Me.HeaderTable.Select(String.Empty, String.Empty, DataViewRowState.Added)
            If Rows.Length > 0 Then
                For Each Row As DataRow In Rows
                    Row("FHA_ALTA") = Now
                    Row("USUARIO") = gUsuario.Login
                    If Me.HeaderTable.Columns.Contains(ID_GUID) Then
                        Row(ID_GUID) = System.Guid.NewGuid
                    End If
                Next
            End If
            Rows = Me.HeaderTable.Select(String.Empty, String.Empty, DataViewRowState.ModifiedCurrent)
            If Rows.Length > 0 Then
                For Each Row As DataRow In Rows
                    Row("FHA_CAMBIO") = Now
                    Row("ULTIMOUSR") = gUsuario.Login
                Next
            End If
            ' Falls back to the system connection string only when none is set and CONFIG provides
            ' one.
            If String.IsNullOrEmpty(Me.ConnectionString) AndAlso CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                Me.ConnectionString = CONFIG.SystemConnectionString
            End If
            ' With CHKConnections, the shared connection and transaction are used and this method
            ' neither commits nor closes them. Otherwise it opens its own connection at
            ' ReadCommitted, commits on success, rolls back on error, and always disposes and
            ' closes in Finally.
            If (SqlHelper.CHKConnections IsNot Nothing) Then
                Dim CnxsCollection = SqlHelper.GetCHKConnections(Me.ConnectionString)
                Cnn = CnxsCollection.Item1
                Trans = CnxsCollection.Item2
            Else
                Cnn = New SqlConnection(Me.ConnectionString)
                Cnn.Open()
                Trans = Cnn.BeginTransaction(IsolationLevel.ReadCommitted)
            End If
            Me.bt.InsertCommand.Connection = Cnn
            Me.bt.UpdateCommand.Connection = Cnn
            Me.bt.DeleteCommand.Connection = Cnn
            Me.bt.InsertCommand.Transaction = Trans
            Me.bt.UpdateCommand.Transaction = Trans
            Me.bt.DeleteCommand.Transaction = Trans
            If (SqlHelper.CHKConnections IsNot Nothing) Then
                Me.bt.Update(Me.HeaderTable)
            Else
                Try
                    Me.bt.Update(Me.HeaderTable)
                    Trans.Commit()
                Catch ex As Exception
                    Trans.Rollback()
                    ' The message is kept and rethrown only after cleanup, so the outer Catch adds
                    ' the table name to it.
                    ErrorMessage = ex.Message
                Finally
                    Trans.Dispose()
                    Cnn.Close()
                End Try
            End If
            If Not String.IsNullOrEmpty(ErrorMessage) Then
                Throw New Exception(ErrorMessage)
            End If
        Catch ex As Exception
            Dim sMsgUsr As String = String.Format("Error al guardar los cambios del libro-Tabla:[{0}].:::.[{1}]", Me.TableName, ex.Message)
            Console.WriteLine(sMsgUsr)
            Throw New Exception(sMsgUsr)
        End Try
    End Sub

    ''' <summary>
    ''' Commit and rollback are left to the caller. There is no signed-in user check here, so a
    ''' missing gUsuario only fails at gUsuario.Login when added or modified rows exist. The
    ''' commands take the connection from Transaction.Connection rather than from
    ''' Transaction.Transaction.
    ''' </summary>
    Public Sub Update(ByVal Transaction As CLS_SqlCommandWithTransaction)
        Dim ErrorMessage As String = String.Empty
        Try
            Dim Rows As DataRow() = Me.HeaderTable.Select(String.Empty, String.Empty, DataViewRowState.Added)
            If Rows.Length > 0 Then
                For Each Row As DataRow In Rows
                    Row("FHA_ALTA") = Now
                    Row("USUARIO") = gUsuario.Login
                    If Me.HeaderTable.Columns.Contains(ID_GUID) Then
                        Row(ID_GUID) = System.Guid.NewGuid
                    End If
                Next
            End If
            Rows = Me.HeaderTable.Select(String.Empty, String.Empty, DataViewRowState.ModifiedCurrent)
            If Rows.Length > 0 Then
                For Each Row As DataRow In Rows
                    Row("FHA_CAMBIO") = Now
                    Row("ULTIMOUSR") = gUsuario.Login
                Next
            End If
            If String.IsNullOrEmpty(Me.ConnectionString) AndAlso CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                Me.ConnectionString = CONFIG.SystemConnectionString
            End If
            Me.bt.InsertCommand.Connection = Transaction.Connection
            Me.bt.UpdateCommand.Connection = Transaction.Connection
            Me.bt.DeleteCommand.Connection = Transaction.Connection
            Me.bt.InsertCommand.Transaction = Transaction.Transaction
            Me.bt.UpdateCommand.Transaction = Transaction.Transaction
            Me.bt.DeleteCommand.Transaction = Transaction.Transaction
            Me.bt.Update(Me.HeaderTable)
            If Not String.IsNullOrEmpty(ErrorMessage) Then
                Throw New Exception(ErrorMessage)
            End If
        Catch ex As Exception
            Dim sMsgUsr As String = String.Format("Error al guardar los cambios del libro-Tabla:[{0}].:::.[{1}]", Me.TableName, ex.Message)
            Console.WriteLine(sMsgUsr)
            Throw New Exception(sMsgUsr)
        End Try
    End Sub

#End Region

#Region "PRIVATE FUNCTIONS"

    ''' <summary>
    ''' Replaces a Nothing, empty or whitespace-only value with CONFIG.SystemConnectionString and
    ''' leaves any other value unchanged.
    ''' </summary>
    Private Sub SetConnectionString()
        If (Me.ConnectionString Is Nothing OrElse Me.ConnectionString.Trim() = String.Empty) Then
            Me.ConnectionString = CONFIG.SystemConnectionString
        End If
    End Sub

#End Region

End Class
End Namespace
