Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBOOK.DataLayer
    ''' <summary>
    ''' The book engine. A book is registered in the catalogue (p_Bloques: Cve_bloq, Nombre_bloq,
    ''' NOMBRE_ALT = header table, NOMBRE_DET = detail table); its tables carry the fixed fields of
    ''' CLS_MAESTRA (sqlEncCreateFields / sqlDetCreateFields) plus the book's own fields. A document
    ''' is one header row, numbered by NUM_DOC within its book, and its detail rows, which carry the
    ''' same NUM_DOC and the header row's CVE_ENC. The table-name lookups are CLS_MAESTRA's.
    ''' </summary>
    Public Module Functions

        ''' <summary>Column that numbers a book's documents, in the header and in the detail table.</summary>
        Public Const PrimaryKey As String = "NUM_DOC"

        ''' <summary>Column added to both tables after CLS_MAESTRA creates them.</summary>
        Private Const ConcatenatedField As String = "Concatenado"

#Region "Table names"

        ''' <summary>Header table of the book; String.Empty when the book is not registered.</summary>
        Public Function GetHeaderTableName(ByVal BookName As String) As String
            Return If(Registry(Nothing).GetHeaderTableName(BookName), String.Empty)
        End Function

        Public Function GetHeaderTableName(ByVal BookName As String, ByVal ConnectionString As String) As String
            Return If(Registry(ConnectionString).GetHeaderTableName(BookName), String.Empty)
        End Function

        Public Function GetHeaderTableName(ByVal BookId As Integer) As String
            Return If(Registry(Nothing).GetHeaderTableName(BookId), String.Empty)
        End Function

        Public Function GetHeaderTableName(ByVal BookId As Integer, ByVal ConnectionString As String) As String
            Return If(Registry(ConnectionString).GetHeaderTableName(BookId), String.Empty)
        End Function

        ''' <summary>Header table of the book, read inside the caller's transaction.</summary>
        Public Function GetHeaderTableName(ByVal BookId As Integer, ByVal Transaction As PROCNASA.DataAccess.CLS_SqlCommandWithTransaction) As String
            Using command As New SqlCommand("SELECT NOMBRE_ALT FROM p_Bloques WHERE Cve_bloq = @BookId", Transaction.Connection, Transaction.Transaction)
                command.Parameters.AddWithValue("@BookId", BookId)
                Dim value As Object = command.ExecuteScalar()
                If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
                Return CStr(value)
            End Using
        End Function

        ''' <summary>Detail table of the book; String.Empty when the book is not registered.</summary>
        Public Function GetDetailTableName(ByVal BookName As String) As String
            Return If(Registry(Nothing).GetDetailTableName(BookName), String.Empty)
        End Function

        Public Function GetDetailTableName(ByVal BookId As Integer) As String
            Return If(Registry(Nothing).GetDetailTableName(BookId), String.Empty)
        End Function

        ''' <summary>Header table of a book given by id (a number) or by name.</summary>
        Public Function TransObtenerHeaderName(ByVal Book As Object, ByVal ConnectionString As String) As String
            If IsBookId(Book) Then Return GetHeaderTableName(CInt(Book), ConnectionString)
            Return GetHeaderTableName(CStr(Book), ConnectionString)
        End Function

        ''' <summary>The header table's columns (no rows).</summary>
        Public Function getTableSchema(ByVal BookName As String) As DataTable
            Dim header As String = GetHeaderTableName(BookName)
            If header = String.Empty Then Throw New Exception(String.Format("El libro {0} no tiene tabla de encabezados registrada.", BookName))
            Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE 1 = 0", header), SystemConnection(Nothing))
        End Function

#End Region

#Region "Reserved names"

        ''' <summary>The fixed fields of a book's tables, which a book's own fields can't be named.</summary>
        Public ReadOnly Property ReservedNames As String()
            Get
                Dim names As New List(Of String)
                For Each definition As String In (CLS_MAESTRA.sqlEncCreateFields & "," & CLS_MAESTRA.sqlDetCreateFields).Split(","c)
                    Dim name As String = definition.Trim().Split(" "c)(0)
                    If Not names.Contains(name, StringComparer.OrdinalIgnoreCase) Then names.Add(name)
                Next
                names.Add(ConcatenatedField)
                Return names.ToArray()
            End Get
        End Property

        Public Function isReservedName(ByVal FieldName As String) As Boolean
            Return CLS_Book.isReservedName(FieldName)
        End Function

#End Region

#Region "Writing documents"

        ''' <summary>
        ''' Writes a new document: its header row and, when given, its detail rows, in one
        ''' transaction. Returns the new document's number (NUM_DOC).
        ''' </summary>
        Public Function InsertinBook(ByVal BookName As String, ByVal Header As List(Of CLS_FieldValues), Optional ByVal Details As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal ConnectionString As String = Nothing) As Integer
            Dim cs As String = SystemConnection(ConnectionString)
            Return InsertDocument(FindBook(BookName, cs), Header, Details, cs)
        End Function

        Public Function InsertinBook(ByVal BookId As Integer, ByVal Header As List(Of CLS_FieldValues), Optional ByVal Details As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal ConnectionString As String = Nothing) As Integer
            Dim cs As String = SystemConnection(ConnectionString)
            Return InsertDocument(FindBook(BookId, cs), Header, Details, cs)
        End Function

        ''' <summary>InsertinBook for a book given by id (a number) or by name.</summary>
        Public Function TransInsertData(ByVal Book As Object, ByVal Header As List(Of CLS_FieldValues), ByVal Details As List(Of List(Of CLS_FieldValues)), ByVal ConnectionString As String) As Integer
            If IsBookId(Book) Then Return InsertinBook(CInt(Book), Header, Details, ConnectionString)
            Return InsertinBook(CStr(Book), Header, Details, ConnectionString)
        End Function

        ''' <summary>
        ''' Writes the header fields of document Id and, when Details is given, replaces its detail
        ''' rows with them, in one transaction. Returns the number of header rows updated.
        ''' </summary>
        Public Function UpdateinBook(ByVal BookName As String, ByVal Header As List(Of CLS_FieldValues), Optional ByVal Details As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal Id As Long = 0, Optional ByVal ConnectionString As String = Nothing) As Integer
            Dim cs As String = SystemConnection(ConnectionString)
            Return UpdateDocument(FindBook(BookName, cs), Header, Details, Id, cs)
        End Function

        Public Function UpdateinBook(ByVal BookId As Integer, ByVal Header As List(Of CLS_FieldValues), Optional ByVal Details As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ByVal Id As Long = 0, Optional ByVal ConnectionString As String = Nothing) As Integer
            Dim cs As String = SystemConnection(ConnectionString)
            Return UpdateDocument(FindBook(BookId, cs), Header, Details, Id, cs)
        End Function

#End Region

#Region "Engine"

        ''' <summary>A registered book: its name (or Nothing when given by id), its id and its tables.</summary>
        Private Class BookTables
            Public Name As String
            Public Id As Integer
            Public Header As String
            Public Detail As String
        End Class

        Private Function Registry(ByVal ConnectionString As String) As CLS_MAESTRA
            Dim maestra As New CLS_MAESTRA()
            If Not String.IsNullOrEmpty(ConnectionString) Then maestra.ConnectionString = ConnectionString
            Return maestra
        End Function

        Private Function SystemConnection(ByVal ConnectionString As String) As String
            If Not String.IsNullOrEmpty(ConnectionString) Then Return ConnectionString
            Return PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End Function

        Private Function IsBookId(ByVal Book As Object) As Boolean
            Return TypeOf Book Is Integer OrElse TypeOf Book Is Short OrElse TypeOf Book Is Long OrElse TypeOf Book Is [Enum]
        End Function

        Private Function FindBook(ByVal BookName As String, ByVal ConnectionString As String) As BookTables
            Dim book As New BookTables With {
                .Name = BookName,
                .Header = GetHeaderTableName(BookName, ConnectionString),
                .Detail = If(Registry(ConnectionString).GetDetailTableName(BookName), String.Empty)}
            If book.Header = String.Empty Then Throw New Exception(String.Format("El libro {0} no tiene tabla de encabezados registrada.", BookName))
            Return book
        End Function

        Private Function FindBook(ByVal BookId As Integer, ByVal ConnectionString As String) As BookTables
            Dim book As New BookTables With {
                .Id = BookId,
                .Header = GetHeaderTableName(BookId, ConnectionString),
                .Detail = If(Registry(ConnectionString).GetDetailTableName(BookId), String.Empty)}
            If book.Header = String.Empty Then Throw New Exception(String.Format("El libro {0} no tiene tabla de encabezados registrada.", BookId))
            Return book
        End Function

        ''' <summary>
        ''' Runs the work inside the caller's ambient transaction (SqlHelper.CHKConnections), which its
        ''' owner commits, or else inside a transaction of its own, committed when the work is done.
        ''' </summary>
        Private Function WriteInTransaction(ByVal ConnectionString As String, ByVal Work As Func(Of SqlConnection, SqlTransaction, Integer)) As Integer
            If PROCNASA.DataAccess.SqlHelper.CHKConnections IsNot Nothing Then
                Dim ambient As Tuple(Of SqlConnection, SqlTransaction) = PROCNASA.DataAccess.SqlHelper.GetCHKConnections(ConnectionString)
                Return Work(ambient.Item1, ambient.Item2)
            End If
            Using connection As New SqlConnection(ConnectionString)
                connection.Open()
                Using transaction As SqlTransaction = connection.BeginTransaction()
                    Dim result As Integer = Work(connection, transaction)
                    transaction.Commit()
                    Return result
                End Using
            End Using
        End Function

        ''' <summary>First value the query gives, with @Id bound to Id (when given).</summary>
        Private Function Scalar(ByVal Sql As String, ByVal Id As Object, ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction) As Object
            Using command As New SqlCommand(Sql, Connection, Transaction)
                If Id IsNot Nothing Then command.Parameters.AddWithValue("@Id", Id)
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The book's id (p_Bloques.Cve_bloq).</summary>
        Private Function BookIdOf(ByVal Book As BookTables, ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction) As Integer
            If Book.Name Is Nothing Then Return Book.Id
            Return CInt(Scalar("SELECT Cve_bloq FROM p_Bloques WHERE Nombre_bloq = @Id", Book.Name, Connection, Transaction))
        End Function

        Private Function InsertDocument(ByVal Book As BookTables, ByVal Header As List(Of CLS_FieldValues), ByVal Details As List(Of List(Of CLS_FieldValues)), ByVal ConnectionString As String) As Integer
            Return WriteInTransaction(ConnectionString,
                Function(connection, transaction)
                    Dim numDoc As Integer = CInt(Scalar(String.Format("SELECT ISNULL(MAX({1}), 0) + 1 FROM {0}", Book.Header, PrimaryKey), Nothing, connection, transaction))
                    Dim keys As New List(Of CLS_FieldValues) From {
                        New CLS_FieldValues("CVE_BLOQ", BookIdOf(Book, connection, transaction), ModEnums.FieldType.Numero),
                        New CLS_FieldValues(PrimaryKey, numDoc, ModEnums.FieldType.Numero)}
                    InsertRow(Book.Header, keys, Header, connection, transaction)
                    SetDocumentId(Book.Header, numDoc, connection, transaction)
                    WriteDetails(Book, numDoc, Details, connection, transaction)
                    Return numDoc
                End Function)
        End Function

        Private Function UpdateDocument(ByVal Book As BookTables, ByVal Header As List(Of CLS_FieldValues), ByVal Details As List(Of List(Of CLS_FieldValues)), ByVal Id As Long, ByVal ConnectionString As String) As Integer
            Return WriteInTransaction(ConnectionString,
                Function(connection, transaction)
                    Dim count As Integer = 0
                    If Header IsNot Nothing AndAlso Header.Count > 0 Then
                        Using command As New SqlCommand() With {.Connection = connection, .Transaction = transaction}
                            Dim assignments As New List(Of String)
                            For Each field As CLS_FieldValues In WritableFields(Book.Header, Header, connection, transaction)
                                assignments.Add(String.Format("{0} = {1}", QuoteName(field.FieldName), AddParameter(command, field)))
                            Next
                            command.CommandText = String.Format("UPDATE {0} SET {1} WHERE {2} = @Id", Book.Header, String.Join(", ", assignments), PrimaryKey)
                            command.Parameters.AddWithValue("@Id", Id)
                            count = command.ExecuteNonQuery()
                        End Using
                    End If
                    If Details IsNot Nothing Then
                        Scalar(String.Format("DELETE FROM {0} WHERE {1} = @Id", DetailTable(Book), PrimaryKey), Id, connection, transaction)
                        WriteDetails(Book, Id, Details, connection, transaction)
                    End If
                    Return count
                End Function)
        End Function

        ''' <summary>Inserts the detail rows of document NumDoc, each with its header row's CVE_ENC.</summary>
        Private Sub WriteDetails(ByVal Book As BookTables, ByVal NumDoc As Long, ByVal Details As List(Of List(Of CLS_FieldValues)), ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction)
            If Details Is Nothing OrElse Details.Count = 0 Then Return
            Dim detailTableName As String = DetailTable(Book)
            Dim cveEnc As Object = Scalar(String.Format("SELECT CVE_ENC FROM {0} WHERE {1} = @Id", Book.Header, PrimaryKey), NumDoc, Connection, Transaction)
            Dim keys As New List(Of CLS_FieldValues) From {
                New CLS_FieldValues("CVE_BLOQ", BookIdOf(Book, Connection, Transaction), ModEnums.FieldType.Numero),
                New CLS_FieldValues("CVE_ENC", cveEnc, ModEnums.FieldType.Numero),
                New CLS_FieldValues(PrimaryKey, NumDoc, ModEnums.FieldType.Numero)}
            For Each detail As List(Of CLS_FieldValues) In Details
                InsertRow(detailTableName, keys, detail, Connection, Transaction)
            Next
        End Sub

        Private Function DetailTable(ByVal Book As BookTables) As String
            If Book.Detail = String.Empty Then Throw New Exception(String.Format("El libro {0} no tiene tabla de detalle registrada.", If(Book.Name, CStr(Book.Id))))
            Return Book.Detail
        End Function

        Private Sub InsertRow(ByVal TableName As String, ByVal Keys As List(Of CLS_FieldValues), ByVal Fields As List(Of CLS_FieldValues), ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction)
            Using command As New SqlCommand() With {.Connection = Connection, .Transaction = Transaction}
                Dim columns As New List(Of String)
                Dim values As New List(Of String)
                For Each field As CLS_FieldValues In Keys.Concat(If(Fields, New List(Of CLS_FieldValues)))
                    columns.Add(QuoteName(field.FieldName))
                    values.Add(AddParameter(command, field))
                Next
                command.CommandText = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", TableName, String.Join(", ", columns), String.Join(", ", values))
                command.ExecuteNonQuery()
            End Using
        End Sub

        Private Function QuoteName(ByVal Name As String) As String
            Return "[" & Name.Replace("]", "]]") & "]"
        End Function

        ''' <summary>Adds the field's value as the command's next parameter; returns its name.</summary>
        Private Function AddParameter(ByVal Command As SqlCommand, ByVal Field As CLS_FieldValues) As String
            Dim name As String = "@p" & Command.Parameters.Count
            Command.Parameters.AddWithValue(name, ParameterValue(Field))
            Return name
        End Function

        ''' <summary>
        ''' The value as its field type writes it: Numero as a number (blank text as NULL), SiNo as
        ''' 1 or 0, Fecha as a date (blank text and the empty date as NULL), Texto and Clave as text.
        ''' </summary>
        Private Function ParameterValue(ByVal Field As CLS_FieldValues) As Object
            Dim value As Object = Field.Value
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            If TypeOf value Is String AndAlso Field.FieldType <> ModEnums.FieldType.Texto AndAlso Field.FieldType <> ModEnums.FieldType.Clave AndAlso String.IsNullOrWhiteSpace(CStr(value)) Then Return DBNull.Value
            Select Case Field.FieldType
                Case ModEnums.FieldType.Numero
                    If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
                    If TypeOf value Is [Enum] Then Return Convert.ToInt64(value)
                    If TypeOf value Is String Then Return CDec(value)
                    Return value
                Case ModEnums.FieldType.SiNo
                    Return If(CBool(value), 1, 0)
                Case ModEnums.FieldType.Fecha
                    Dim day As Date = CDate(value)
                    If day = Date.MinValue Then Return DBNull.Value
                    Return day
                Case Else
                    Return CStr(value)
            End Select
        End Function

#End Region

    End Module
End Namespace
