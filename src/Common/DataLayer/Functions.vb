Option Explicit On
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA

Namespace Common.DataLayer
    ''' <summary>
    ''' Every GetDataTable overload opens a SqlConnection on the given connection string and copies
    ''' each reader row into a new DataTable. The column types come from the reader's schema. The
    ''' two SQL-text overloads throw on a blank statement or blank connection string, while the
    ''' field-list overload returns Nothing in that case.
    ''' </summary>
    Public Module Functions
        ''' <summary>
        ''' Builds a SELECT statement and hands it to the progress-reporting overload. For example,
        ''' Fields {"A", "", "B"}, TableName "T" and FilterString "X = 1" yield "SELECT A, B FROM T
        ''' WHERE X = 1". A Nothing or empty Fields list selects "*". A blank or Nothing filter adds
        ''' no WHERE clause.
        ''' </summary>
        Public Function GetDataTable(ByVal Fields As List(Of String), ByVal TableName As String, ByVal FilterString As String _
                                     , ByVal ConnectionString As String, ByRef ProgressValue As Integer _
                                     , ByRef ProgressMaximum As Integer) As DataTable

            Dim ColumnsList As String, DataTable As DataTable = Nothing
            Try
                If Not TableName Is Nothing AndAlso TableName.Trim <> String.Empty AndAlso _
                   Not ConnectionString Is Nothing AndAlso ConnectionString.Trim <> String.Empty Then
                    ColumnsList = String.Empty
                    If Not Fields Is Nothing AndAlso Fields.Count > 0 Then
                        For Each Field As String In Fields
                            ' Blank entries are skipped, so a list made only of blanks leaves
                            ' ColumnsList empty and no query runs.
                            If Not Field Is Nothing AndAlso Field.Trim <> String.Empty Then
                                ' A separator is added only once a field is already present, so
                                ' the list never starts with a comma.
                                ColumnsList &= IIf(ColumnsList.Trim <> String.Empty, ", " & Field, Field)
                            End If
                        Next
                    Else
                        ColumnsList = "*"
                    End If
                    ' Reached with an empty list only when every supplied field was blank, and
                    ' then the method returns Nothing.
                    If ColumnsList.Trim <> String.Empty Then
                        DataTable = GetDataTable(String.Format("SELECT {0} FROM {1}{2}", ColumnsList, TableName _
                                                               , IIf(Not FilterString Is Nothing AndAlso FilterString.Trim <> String.Empty, " WHERE " & FilterString, String.Empty)) _
                                                               , ConnectionString, ProgressValue, ProgressMaximum)
                    End If

                End If

            Catch ex As Exception
                Console.WriteLine("Exception: " & ex.Message)
                Throw ex
            End Try

            Return DataTable
        End Function
        ''' <summary>
        ''' Runs the statement and reports progress through the ByRef arguments. First it sets
        ''' ProgressMaximum from a COUNT(*) query over the same source, then it raises ProgressValue
        ''' by one per row read, never past ProgressMaximum.
        ''' </summary>
        Public Function GetDataTable(ByVal SQLStatement As String, ByVal ConnectionString As String, ByRef ProgressValue As Integer, ByRef ProgressMaximum As Integer) As DataTable
            Dim DBConnection As SqlConnection = Nothing
            Dim DBCommand As SqlCommand
            Dim DBDataReader As SqlDataReader = Nothing
            Dim SchemaTable As DataTable
            Dim DataTable As DataTable
            Dim RowBuffer As DataRow
            Dim NewRow As DataRow

            Try

                ' The function name serves as the result variable, so the result stays Nothing
                ' unless the whole read completes.
                GetDataTable = Nothing
                If Not SQLStatement Is Nothing AndAlso SQLStatement.Trim <> String.Empty AndAlso _
                   Not ConnectionString Is Nothing AndAlso ConnectionString.Trim <> String.Empty Then
                    DBConnection = New SqlConnection(ConnectionString)

                    DBConnection.Open()

                    ' A failure of the count query must not stop the real query, so any error here
                    ' just leaves ProgressMaximum at 0.
                    Try
                        ' Keeps everything from the first "FROM" onward. If the text has no
                        ' "FROM", InStr returns 0 and Mid throws on a start of 0, which the Catch
                        ' turns into a maximum of 0.
                        Dim CountSource As String = Mid(SQLStatement, InStr(SQLStatement.ToUpper, "FROM"))
                        ' Removes a trailing ORDER BY, which the count query does not need. For
                        ' example, "FROM T ORDER BY x" has InStrRev = 8, and Substring(0, 7)
                        ' leaves "FROM T ".
                        If InStrRev(CountSource.ToUpper, "ORDER BY") > 0 Then CountSource = CountSource.Substring(0, InStrRev(CountSource.ToUpper, "ORDER BY") - 1)
                        DBCommand = New SqlCommand("SELECT COUNT(*) " & CountSource, DBConnection)
                        ProgressMaximum = CType(DBCommand.ExecuteScalar(), Integer)
                    Catch
                        ProgressMaximum = 0
                    End Try
                    ProgressValue = 0

                    DBCommand = New SqlCommand(SQLStatement, DBConnection)
                    DBDataReader = DBCommand.ExecuteReader()
                    SchemaTable = DBDataReader.GetSchemaTable()

                    ' The reader's schema table has one row per result column, and its DataType
                    ' entry holds a System.Type whose name is resolved again by Type.GetType.
                    If Not SchemaTable Is Nothing AndAlso SchemaTable.Rows.Count > 0 Then

                        DataTable = New DataTable

                        For Each RowBuffer In SchemaTable.Rows

                            DataTable.Columns.Add(RowBuffer.Item("ColumnName").ToString, Type.GetType(RowBuffer.Item("DataType").ToString))

                        Next

                    Else
                        Throw New Exception("Error al generar el esquema de la tabla de datos")
                    End If

                    Do While DBDataReader.Read

                        NewRow = DataTable.NewRow

                        ' The buffer is sized to the column count built from the schema, so
                        ' GetValues fills exactly one slot per column.
                        Dim values(DataTable.Columns.Count - 1) As Object
                        DBDataReader.GetValues(values)
                        NewRow.ItemArray = values
                        DataTable.Rows.Add(NewRow)

                        ' The cap matters when the count was 0 after a failure, or lower than the
                        ' rows actually read; in those cases the progress value stops at the
                        ' maximum.
                        If ProgressValue < ProgressMaximum Then
                            ProgressValue += 1
                        End If

                    Loop

                    ' Resources are released here on success. The Finally block repeats the
                    ' release so that an exception also frees the reader and connection, and
                    ' closing or disposing them a second time is allowed.
                    DBDataReader.Close()
                    DBConnection.Close()
                    DBConnection.Dispose()
                    GetDataTable = DataTable
                Else
                    Throw New Exception("Parámetros inválidos")
                End If
            Catch ex As Exception
                ' The message is written to the console before the exception is rethrown to the
                ' caller.
                Console.WriteLine("Exception: " & ex.Message)
                Throw ex
            Finally
                If Not DBDataReader Is Nothing Then DBDataReader.Close()
                If Not DBConnection Is Nothing Then DBConnection.Dispose()
            End Try

            Return GetDataTable

        End Function
        ''' <summary>
        ''' Works like the progress-reporting overload, but without the count query and without
        ''' progress output.
        ''' </summary>
        Public Function GetDataTable(ByVal SQLStatement As String, ByVal ConnectionString As String) As DataTable
            Dim DBConnection As SqlConnection = Nothing
            Dim DBCommand As SqlCommand
            Dim DBDataReader As SqlDataReader = Nothing
            Dim SchemaTable As DataTable
            Dim DataTable As DataTable
            Dim RowBuffer As DataRow
            Dim NewRow As DataRow

            Try

                GetDataTable = Nothing
                If Not SQLStatement Is Nothing AndAlso SQLStatement.Trim <> String.Empty AndAlso _
                   Not ConnectionString Is Nothing AndAlso ConnectionString.Trim <> String.Empty Then
                    DBConnection = New SqlConnection(ConnectionString)

                    DBConnection.Open()

                    DBCommand = New SqlCommand(SQLStatement, DBConnection)
                    DBDataReader = DBCommand.ExecuteReader()
                    SchemaTable = DBDataReader.GetSchemaTable()

                    ' Throws when the statement returns no result columns, so a command with no
                    ' result set raises this error instead of returning an empty table.
                    If Not SchemaTable Is Nothing AndAlso SchemaTable.Rows.Count > 0 Then

                        DataTable = New DataTable

                        For Each RowBuffer In SchemaTable.Rows

                            DataTable.Columns.Add(RowBuffer.Item("ColumnName").ToString, Type.GetType(RowBuffer.Item("DataType").ToString))

                        Next

                    Else
                        Throw New Exception("Error al generar el esquema de la tabla de datos")
                    End If

                    ' Each row is copied in bulk through GetValues into ItemArray, so the values
                    ' keep the order of the schema columns.
                    Do While DBDataReader.Read

                        NewRow = DataTable.NewRow

                        Dim values(DataTable.Columns.Count - 1) As Object
                        DBDataReader.GetValues(values)
                        NewRow.ItemArray = values
                        DataTable.Rows.Add(NewRow)

                    Loop

                    DBDataReader.Close()
                    DBConnection.Close()
                    DBConnection.Dispose()
                    GetDataTable = DataTable
                Else
                    Throw New Exception("Parámetros inválidos")
                End If
            Catch ex As Exception
                Console.WriteLine("Exception: " & ex.Message)
                Throw ex
            Finally
                If Not DBDataReader Is Nothing Then DBDataReader.Close()
                If Not DBConnection Is Nothing Then DBConnection.Dispose()
            End Try

            Return GetDataTable

        End Function
    End Module

End Namespace

Namespace Corp.DataLayer
    ''' <summary>
    ''' Looks up rows in tbl_GROUP through CLS_GROUP and rewraps any error with the method name.
    ''' Only the original message text is kept.
    ''' </summary>
    Public Class CLS_Group_DAL
        '''<summary>
        ''' Accede a la tabla de grupos corporativos y extrae el grupo corporativo que corresponde al código
        ''' específico indicado por parámetro</summary>
        Public Shared Function GetGroupByCode(ByVal Code As String) As PROCNASA.Classes.CLS_GROUP
            Dim Groups As Classes.CLS_GROUP
            Try
                ' Doubling single quotes keeps the code inside the quoted literal; for example,
                ' "O'B" becomes 'O''B'.
                Groups = PROCNASA.Classes.CLS_GROUP.GetGroupDbMinetra(String.Format("SELECT * FROM tbl_GROUP WHERE DESIGNACION = '{0}'", Replace(Code, "'", "''")))

                Return Groups

            Catch ex As System.Exception
                Throw New System.Exception(String.Format("GetGroupByCode Error: [{0}]", ex.Message))
            End Try
        End Function

    End Class
    ''' <summary>
    ''' Reads tbl_USUARIO using the connection string held in PROCNASA.GLOBAL.CONFIG_CORP. Each
    ''' method rethrows errors as a new exception whose text starts with its own name.
    ''' </summary>
    Public Class CLS_User_DAL
        Public Shared Function GetAllUsers() As Data.DataTable
            Try
                Return (PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM tbl_USUARIO", PROCNASA.GLOBAL.CONFIG_CORP.DbMinetraConnectionString))
            Catch ex As System.Exception
                Throw New System.Exception(String.Format("GetAllUsers Error: [{0}]", ex.Message()))

            End Try
        End Function
        Public Shared Function GetUserByLogin(ByVal cLOGIN As String) As PROCNASA.Classes.CLS_USUARIO
            Try
                ' The login is embedded in a quoted literal after doubling its single quotes, the
                ' same as in the other lookups.
                Return (PROCNASA.Classes.CLS_USUARIO.GetUsuarioDbMinetra_(String.Format("SELECT * FROM tbl_USUARIO WHERE LOGIN = '{0}'", Replace(cLOGIN, "'", "''"))))
            Catch ex As Exception
                Throw New Exception(String.Format("GetUserByLogin Error: [{0}]", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Accede a la tabla de usuarios y extrae el usuario que corresponde a las iniciales 
        ''' especificas indicadas por parámetro</summary>
        Public Shared Function GetUserByInitials(ByVal Initials As String) As PROCNASA.Classes.CLS_USUARIO
            Try
                Return (PROCNASA.Classes.CLS_USUARIO.GetUsuarioDbMinetra_(String.Format("SELECT * FROM tbl_USUARIO WHERE INICIALES = '{0}'", Replace(Initials, "'", "''"))))
            Catch ex As Exception
                Throw New Exception(String.Format("GetUserByInitials Error: [{0}]", ex.Message))
            End Try
        End Function
        'obtiene los usuarios del grupo
        Public Shared Function GetUsersByGroup(ByVal GroupCode As String) As List(Of Classes.CLS_USUARIO)
            Try
                Dim Users As New List(Of Classes.CLS_USUARIO)
                ' Only the INICIALES column is read here; each full user record is then loaded
                ' with its own query through GetUserByInitials, so N members cost N + 1 queries.
                Dim DataTable As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT INICIALES FROM tbl_USUARIO WHERE GRUPO_USUARIO = '{0}'", Replace(GroupCode, "'", "''")) _
                                                                                        , PROCNASA.GLOBAL.CONFIG_CORP.DbMinetraConnectionString)

                If Not DataTable Is Nothing Then

                    If DataTable.Rows.Count > 0 Then

                        For Each Row As DataRow In DataTable.Rows
                            Dim User As Classes.CLS_USUARIO = GetUserByInitials(Row("INICIALES").ToString())
                            ' Initials that resolve to no user are left out, so the list can be
                            ' shorter than the row count.
                            If Not User Is Nothing Then
                                Users.Add(User)
                            End If
                        Next

                        Return Users
                    End If
                Else
                    ' A Nothing table from SqlHelper is passed on as a Nothing result instead of
                    ' an empty list.
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("GetUsersByGroup: Error: [{0}]", ex.Message))

            End Try
        End Function

    End Class
End Namespace

Namespace Welravia.DataLayer
    ''' <summary>
    ''' Reads and writes tbl_BITACORA on the connection string that the constructor takes from
    ''' PROCNASA.GLOBAL.CONFIG. Each query is built as SQL text with dates embedded as literals.
    ''' </summary>
    Public Class CLS_Bitacora

#Region "Private variables"

#End Region
#Region "Properties"
        ''' <summary>
        ''' Cadena de conexión a la Base de Datos del Sistema Welravia
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ConnectionString As String
#End Region
#Region "Public methods"

#End Region
#Region "CRUD"
        'Constructor del dataLayer Bitacora
        Public Sub New()

            ' ConnectionString is set only when the configuration exists and its
            ' WelraviaConnectionString is non-empty; otherwise the property stays Nothing until a
            ' caller assigns it.
            If Not PROCNASA.GLOBAL.CONFIG Is Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.WelraviaConnectionString) Then
                ConnectionString = PROCNASA.GLOBAL.CONFIG.WelraviaConnectionString

            End If
        End Sub

        ''' <summary>
        '''  Inserta un registro de acceso al sistema
        ''' </summary>
        ''' <param name="UserId"></param>
        ''' <param name="LogType"></param>
        ''' <param name="LogMessage"></param>
        ''' <param name="StationName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PushBitacora(ByVal UserId As Integer, ByVal LogType As EntityObjects.CLS_BitacoraInfo.eType, ByVal LogMessage As String, ByVal StationName As String) As Integer
            Try
                ' The insert runs only after the connection check passes. When the check fails, or
                ' when any exception is caught and discarded below, the function returns the
                ' Integer default of 0.
                If PROCNASA.DataAccess.SqlHelper.VerifyDatabaseConnection(ConnectionString) Then
                    ' Sends a single batch that inserts the row and then selects @@IDENTITY, so
                    ' ExecuteScalar returns the new row's identity value.
                    Dim InsertQuery As New System.Text.StringBuilder("DECLARE @Identity INT")
                    With InsertQuery
                        .AppendLine()
                        ' HORA receives the current time as a short time string in the process
                        ' culture. UserId and the enum value are embedded as numbers, and the text
                        ' fields go through Funciones.sqlEscape.
                        .AppendLine(String.Format("INSERT INTO tbl_BITACORA (USUARIO, HORA, TIPO, MENSAJE, ESTACION) VALUES ({0}, '{1}', {2}, '{3}', '{4}')", UserId, Now.ToShortTimeString, CInt(LogType), Funciones.sqlEscape(LogMessage), Funciones.sqlEscape(StationName)))
                        .AppendLine("SET @Identity = @@IDENTITY" & vbCrLf & "SELECT @Identity")
                        Return CInt(PROCNASA.DataAccess.SqlHelper.ExecuteScalar(.ToString, ConnectionString))
                    End With
                End If
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Joins each tbl_BITACORA row with its user's INICIALES. tbl_USUARIO is addressed with a
        ''' three-part name built from PROCNASA.GLOBAL.CONFIG.DbPass, while tbl_BITACORA is read on
        ''' this instance's connection. Rows come newest first by BITACORALOGS.
        ''' </summary>
        Public Function GetSimpleReport(ByVal InitialDate As Date, ByVal FinalDate As Date) As DataTable
            ' Both dates are formatted as yyyy-MM-dd and BETWEEN includes both ends, so for
            ' example 2020-01-01 to 2020-01-31 covers the whole 31-day range.
            Return (PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT bit.BITACORALOGS, bit.FECHA, bit.HORA, bit.TIPO, " & _
                                                                   "bit.MENSAJE, bit.ESTACION, bit.USUARIO, us.INICIALES FROM " & PROCNASA.GLOBAL.CONFIG.DbPass & ".dbo.tbl_USUARIO us " & _
                                                                   "INNER JOIN tbl_BITACORA bit ON bit.USUARIO = us.ID " & _
                                                                   "WHERE bit.FECHA BETWEEN '" & Format(InitialDate, "yyyy-MM-dd") & "' AND '" & Format(FinalDate, "yyyy-MM-dd") & "' order by BITACORALOGS DESC", ConnectionString))
        End Function
        ''' <summary>
        ''' Same report, limited to one user id.
        ''' </summary>
        Public Function GetSimpleReport(ByVal InitialDate As Date, ByVal FinalDate As Date, ByVal UserId As String) As DataTable
            Return (PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT bit.BITACORALOGS, bit.FECHA, bit.HORA, bit.TIPO, " & _
                                                                   "bit.MENSAJE, bit.ESTACION, bit.USUARIO, us.INICIALES FROM " & PROCNASA.GLOBAL.CONFIG.DbPass & ".dbo.tbl_USUARIO us " & _
                                                                   "INNER JOIN tbl_BITACORA bit ON bit.USUARIO = us.ID " & _
                                                                   "WHERE bit.FECHA BETWEEN '" & Format(InitialDate, "yyyy-MM-dd") & "' AND '" & Format(FinalDate, "yyyy-MM-dd") & "' " & _
                                                                   "AND bit.USUARIO = " & CLng(Val(UserId)) & " ORDER BY bit.BITACORALOGS DESC", ConnectionString))
        End Function
        ''' <summary>
        ''' Returns True when at least one tbl_BITACORA row of the given type has a FECHA within the
        ''' date range. Only the date part of each bound is used, since the format drops the time.
        ''' </summary>
        Public Function ExisteEnBitacora(ByVal InitialDate As DateTime, ByVal FinalDate As DateTime, ByVal TipoBitacora As EntityObjects.CLS_BitacoraInfo.eType) As Boolean
            Dim ID As Object = PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format("SELECT COUNT(*) FROM tbl_BITACORA WHERE TIPO = {0} AND FECHA BETWEEN '" & _
                                                                                         Format(InitialDate, "yyyy-MM-dd") & "' AND '" & Format(FinalDate, "yyyy-MM-dd") & "'", _
                                                                                         CInt(TipoBitacora)), ConnectionString)
            ' A Nothing or non-numeric scalar counts as no match, so the method returns False.
            If Not ID Is Nothing Then
                If IsNumeric(ID) Then
                    Return CInt(ID) > 0
                End If
            End If
            ExisteEnBitacora = False
        End Function

        ''' <summary>
        ''' Filters by type, by date range and by a substring of MENSAJE joined with ADICIONAL,
        ''' where a NULL ADICIONAL counts as empty. A match in either column qualifies. Results are
        ''' in ascending BITACORALOGS order and are mapped through the row overload.
        ''' </summary>
        Public Function GetBitacora(ByVal InitialDate As Date, _
                                    ByVal FinalDate As Date, _
                                    ByVal TipoBitacora As EntityObjects.CLS_BitacoraInfo.eType, _
                                    ByVal Mensaje As String) As List(Of EntityObjects.CLS_BitacoraInfo)
            ' The dates here use the M/d/yyyy format, unlike the yyyy-MM-dd format used elsewhere
            ' in this class. Quotes in Mensaje are doubled, but % and _ remain LIKE wildcards, and
            ' an empty Mensaje produces '%%'.
            Dim DataTable As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM tbl_BITACORA WHERE TIPO = {0}" & _
                                                                                                      " AND FECHA BETWEEN '{1}' AND '{2}'" & _
                                                                                                      " AND MENSAJE + ' ' + ISNULL(ADICIONAL, '') LIKE '%{3}%' ORDER BY BITACORALOGS ASC", CInt(TipoBitacora), Format(InitialDate, "M/d/yyyy") _
                                                                                                      , Format(FinalDate, "M/d/yyyy"), Replace(Mensaje, "'", "''")) _
                                                                                      , ConnectionString)

            If Not DataTable Is Nothing Then
                ' A list is built only when there are rows; otherwise the function reaches its end
                ' and returns Nothing.
                If DataTable.Rows.Count > 0 Then
                    Dim List As New List(Of EntityObjects.CLS_BitacoraInfo), RowBuffer As DataRow
                    For Each RowBuffer In DataTable.Rows
                        List.Add(GetBitacora(RowBuffer))
                    Next

                    Return (List)
                End If
            End If
        End Function

        ''' <summary>
        ''' Maps a single tbl_BITACORA row to a CLS_BitacoraInfo object. The row must contain every
        ''' column read here, which the SELECT * in the list overload supplies.
        ''' </summary>
        Public Function GetBitacora(ByVal Row As DataRow) As EntityObjects.CLS_BitacoraInfo
            If Not Row Is Nothing Then

                Dim BitacoraObject As New EntityObjects.CLS_BitacoraInfo

                ' Nullable columns are assigned only when they are not DBNull, so those properties
                ' keep their defaults.
                If Not IsDBNull(Row("FECHA")) Then BitacoraObject.CreationDate = CDate(Row("FECHA"))
                If Not IsDBNull(Row("BITACORALOGS")) Then BitacoraObject.Id = CInt(Row("BITACORALOGS"))
                ' TIPO is converted to Integer first and then cast to the enum, so a number
                ' outside the enum's defined values is still stored.
                If Not IsDBNull(Row("TIPO")) Then BitacoraObject.LogType = CType(CType(Row("TIPO"), Integer), EntityObjects.CLS_BitacoraInfo.eType)
                ' A DBNull in MENSAJE or ESTACION becomes an empty string through ToString before
                ' trimming.
                BitacoraObject.Message = Row("MENSAJE").ToString.Trim
                BitacoraObject.Station = Row("ESTACION").ToString.Trim
                If Not IsDBNull(Row("USUARIO")) Then BitacoraObject.UserId = CInt(Row("USUARIO"))

                Return BitacoraObject
            Else
                ' A Nothing row throws instead of returning an empty object.
                Throw New Exception("Filas no asignada")
            End If
        End Function
#End Region

    End Class
End Namespace
