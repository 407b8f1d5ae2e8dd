' Reads and writes the active-users book, converting between its table rows and
' CLS_ActiveUsersEntity objects. Every public method first asks CLS_MAESTRA for the physical table
' name of CONFIG.ActiveUsersBook, stores it in MainBook, and continues only when that name is
' non-empty. Reads run SQL through SqlHelper and pass each DataRow to the row-mapping overload.
' Writes pack the entity's four data fields as CLS_FieldValues and hand them to
' DataLayer.Functions. ConnectionString must hold a value before any call, whether it comes from
' the constructor or the caller.
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace eBook.DataLayer.InternalBooks
Public Class CLS_ActiveUsersDAL
    Public Const m_BookName As String = "ActiveUsers"
    ''' <summary>
    ''' Holds the table name resolved by the most recent call. Every public method overwrites it, so
    ''' instances share no stable value here across calls.
    ''' </summary>
    Private MainBook As String = String.Empty

    ''' <summary>
    ''' Copies the system connection string only when it contains non-whitespace text. Otherwise
    ''' ConnectionString stays Nothing until a caller assigns it.
    ''' </summary>
    Public Sub New()
        If (Not String.IsNullOrWhiteSpace(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) Then
            Me.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End If
    End Sub
    Public Property ConnectionString() As String


    ''' <summary>
    ''' Each column is checked for DBNull first, so a null column leaves the matching entity
    ''' property at its default value. The Id column name comes from BOOK_FIELDS, while the other
    ''' names come from CONFIG.ActiveUsersFields. If the table name cannot be resolved, this returns
    ''' Nothing even though the row is already in hand.
    ''' </summary>
    Public Function GetEntityObjects(ByVal Row As DataRow) As CLS_ActiveUsersEntity
        Try
            Dim BooksManager As New DataLayer.CLS_MAESTRA
            BooksManager.ConnectionString = Me.ConnectionString
            MainBook = BooksManager.GetHeaderTableName(CONFIG.ActiveUsersBook)
            If (Not String.IsNullOrEmpty(Me.MainBook)) Then
                Dim m_ActiveUsersEntity As New CLS_ActiveUsersEntity
                With m_ActiveUsersEntity
                    If (Not IsDBNull(Row.Item(BOOK_FIELDS.Id))) Then
                        .Id = CType(Row.Item(BOOK_FIELDS.Id), Integer)
                    End If
                    If (Not IsDBNull(Row.Item(CONFIG.ActiveUsersFields.UserName))) Then
                        .UsuarioActivo = CType(Row.Item(CONFIG.ActiveUsersFields.UserName), String)
                    End If
                    If (Not IsDBNull(Row.Item(CONFIG.ActiveUsersFields.StartDate))) Then
                        .FechaDeInicio = CType(Row.Item(CONFIG.ActiveUsersFields.StartDate), Date)
                    End If
                    If (Not IsDBNull(Row.Item(CONFIG.ActiveUsersFields.Division))) Then
                        .Seccion = CType(Row.Item(CONFIG.ActiveUsersFields.Division), String)
                    End If
                    If (Not IsDBNull(Row.Item(CONFIG.ActiveUsersFields.ID_CAPTURA))) Then
                        ' The capture id is converted to Double, not Integer, so the column may
                        ' hold non-integral numbers without this conversion failing.
                        .IdCaptura = CType(Row.Item(CONFIG.ActiveUsersFields.ID_CAPTURA), Double)
                    End If
                End With
                Return m_ActiveUsersEntity
            End If
        Catch ex As Exception
            ' Wrapping keeps only the message; the original exception type and stack trace do not
            ' reach the caller.
            Throw New Exception(ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the whole table ordered by ID. It returns Nothing, not an empty list, when the table
    ''' name is missing or there are no rows, so callers must check for Nothing.
    ''' </summary>
    Public Function GetEntityObjects() As List(Of CLS_ActiveUsersEntity)
        Try
            Dim BooksManager As New DataLayer.CLS_MAESTRA
            BooksManager.ConnectionString = Me.ConnectionString
            MainBook = BooksManager.GetHeaderTableName(CONFIG.ActiveUsersBook)
            If (Not String.IsNullOrEmpty(Me.MainBook)) Then
                Dim m_Sql As String = String.Format("SELECT * FROM {0} ORDER BY ID", Me.MainBook)
                Dim m_DT As DataTable = SqlHelper.ExecuteDatatable(m_Sql, Me.ConnectionString)
                If (Not m_DT Is Nothing) Then
                    If (m_DT.Rows.Count > 0) Then
                        Dim m_ListOfActiveUsersEntity As New List(Of CLS_ActiveUsersEntity)
                        For Each dr As DataRow In m_DT.Rows
                            ' Each call here resolves the table name again through CLS_MAESTRA, so
                            ' a table of 50 rows costs 50 extra lookups. If a lookup yields an
                            ' empty name, Nothing is added to the list for that row.
                            m_ListOfActiveUsersEntity.Add(GetEntityObjects(dr))
                        Next
                        Return m_ListOfActiveUsersEntity
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Because Id is an Integer, formatting it into the SQL produces only digits and an optional
    ''' minus sign. Only the first returned row is mapped.
    ''' </summary>
    Public Function GetEntityObjects(ByVal Id As Integer) As CLS_ActiveUsersEntity
        Try
            Dim BooksManager As New DataLayer.CLS_MAESTRA
            BooksManager.ConnectionString = Me.ConnectionString
            MainBook = BooksManager.GetHeaderTableName(CONFIG.ActiveUsersBook)
            If (Not String.IsNullOrEmpty(Me.MainBook)) Then
                Dim m_Sql As String = String.Format("SELECT * FROM {0} WHERE ID = {1}", Me.MainBook, Id)
                Dim m_DT As DataTable = SqlHelper.ExecuteDatatable(m_Sql, Me.ConnectionString)
                If (Not m_DT Is Nothing) Then
                    If (m_DT.Rows.Count > 0) Then
                        Return GetEntityObjects(m_DT.Rows(0))
                    End If
                End If
            End If
        Catch ex As Exception
            ' Unlike the other methods, this rethrows the caught exception object itself instead
            ' of wrapping its message.
            Throw ex
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' The entity's Id is not sent, so the book assigns the row's key. The book is identified to
    ''' InsertinBook by CONFIG.ActiveUsersBook, while MainBook only gates the call. The result is
    ''' whatever InsertinBook returns, or 0 when the entity is Nothing or the name is blank.
    ''' </summary>
    Public Function Insert(ByVal ActiveUsersEntity As CLS_ActiveUsersEntity) As Integer
        Try
            Dim BooksManager As New DataLayer.CLS_MAESTRA
            BooksManager.ConnectionString = Me.ConnectionString
            MainBook = BooksManager.GetHeaderTableName(CONFIG.ActiveUsersBook)
            If (Not ActiveUsersEntity Is Nothing) Then
                With ActiveUsersEntity
                    Dim m_HeaderFields As New List(Of CLS_FieldValues)
                    m_HeaderFields.Add(New CLS_FieldValues(CONFIG.ActiveUsersFields.UserName, .UsuarioActivo, DataLayer.ModEnums.FieldType.Texto))
                    m_HeaderFields.Add(New CLS_FieldValues(CONFIG.ActiveUsersFields.StartDate, .FechaDeInicio, DataLayer.ModEnums.FieldType.Fecha))
                    m_HeaderFields.Add(New CLS_FieldValues(CONFIG.ActiveUsersFields.Division, .Seccion, DataLayer.ModEnums.FieldType.Texto))
                    m_HeaderFields.Add(New CLS_FieldValues(CONFIG.ActiveUsersFields.ID_CAPTURA, .IdCaptura, DataLayer.ModEnums.FieldType.Numero))
                    If (Not String.IsNullOrWhiteSpace(Me.MainBook)) Then
                        Return DataLayer.Functions.InsertinBook(CONFIG.ActiveUsersBook, m_HeaderFields, Nothing, Me.ConnectionString)
                    End If
                End With
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Sends the same four fields as Insert and selects the target row by the entity's Id. The
    ''' result is 0 when the entity is Nothing or the table name is blank.
    ''' </summary>
    Public Function Update(ByVal ActiveUsersEntity As CLS_ActiveUsersEntity) As Integer
        Try
            Dim BooksManager As New DataLayer.CLS_MAESTRA
            BooksManager.ConnectionString = Me.ConnectionString
            MainBook = BooksManager.GetHeaderTableName(CONFIG.ActiveUsersBook)
            If (Not ActiveUsersEntity Is Nothing) Then
                With ActiveUsersEntity
                    Dim m_HeaderFields As New List(Of CLS_FieldValues)
                    m_HeaderFields.Add(New CLS_FieldValues(CONFIG.ActiveUsersFields.UserName, .UsuarioActivo, DataLayer.ModEnums.FieldType.Texto))
                    m_HeaderFields.Add(New CLS_FieldValues(CONFIG.ActiveUsersFields.StartDate, .FechaDeInicio, DataLayer.ModEnums.FieldType.Fecha))
                    m_HeaderFields.Add(New CLS_FieldValues(CONFIG.ActiveUsersFields.Division, .Seccion, DataLayer.ModEnums.FieldType.Texto))
                    m_HeaderFields.Add(New CLS_FieldValues(CONFIG.ActiveUsersFields.ID_CAPTURA, .IdCaptura, DataLayer.ModEnums.FieldType.Numero))
                    If (Not String.IsNullOrWhiteSpace(Me.MainBook)) Then
                        Return DataLayer.Functions.UpdateinBook(CONFIG.ActiveUsersBook, m_HeaderFields, Nothing, .Id, Me.ConnectionString)
                    End If
                End With
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return 0
    End Function

    Public Function Delete(ByVal UserName As String) As Integer
        Try
            Dim BooksManager As New DataLayer.CLS_MAESTRA
            BooksManager.ConnectionString = Me.ConnectionString
            MainBook = BooksManager.GetHeaderTableName(CONFIG.ActiveUsersBook)
            If (Not String.IsNullOrEmpty(Me.MainBook)) Then
                Return CType(SqlHelper.ExecuteScalar(String.Format("DELETE FROM {0} WHERE NOMBRE_USUARIO = '{1}'; SELECT @@ROWCOUNT", Me.MainBook, If(UserName, String.Empty).Replace("'", "''")), Me.ConnectionString, 0), Integer)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns the raw table ordered by ID for lookup grids. It gives Nothing instead of an empty
    ''' table when no rows exist or the table name cannot be resolved.
    ''' </summary>
    Public Function GetSimpleHelpTable() As DataTable
        Try
            Dim BooksManager As New DataLayer.CLS_MAESTRA
            BooksManager.ConnectionString = Me.ConnectionString
            MainBook = BooksManager.GetHeaderTableName(CONFIG.ActiveUsersBook)
            If (Not String.IsNullOrEmpty(Me.MainBook)) Then
                Dim m_Sql As String = String.Format("SELECT * FROM {0} ORDER BY ID", Me.MainBook)
                Dim m_DT As DataTable = SqlHelper.ExecuteDatatable(m_Sql, Me.ConnectionString)
                If (Not m_DT Is Nothing) Then
                    If (m_DT.Rows.Count > 0) Then
                        Return m_DT
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Nothing
    End Function
End Class
End Namespace
