' Reads and writes menu items in the NIVMEN00 table, converting rows to CLS_MenuInfo objects, and
' keeps related rows in NIVACC00, NIVPER00 and NIVFIL00 in step. Each statement is built as SQL
' text from entity values and run against ConnectionString through the SQL.SQLDisconectedSchema
' and SqlHelper helpers. The row-mapping overload of GetEntityObject is shared by the lookup and
' search methods. Items form a tree: valorAsociadoId holds the parent's EstadoId, and PrgMen holds
' a path code. CreateMenuItem and GetOrderMenu extend that path from the highest sibling code.
' Many methods catch errors and throw a new Exception that keeps only the message text.
Imports System.Data.SqlClient
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Welravia.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Welravia.DataLayer
Public Class CLS_NIVMEN00

    ''' <summary>
    ''' Takes the connection string from the global configuration. If [GLOBAL].CONFIG is Nothing,
    ''' ConnectionString stays Nothing until it is set through the property.
    ''' </summary>
    Public Sub New()
        If [GLOBAL].CONFIG IsNot Nothing Then
            ConnectionString = [GLOBAL].CONFIG.WelraviaConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Lets a caller point the class at a database other than the one in the global configuration.
    ''' </summary>
    Public Sub New(ConnectionString As String)
        Me.ConnectionString = ConnectionString
    End Sub

    Public Property ConnectionString As String

    ''' <summary>
    ''' Builds the exec text for Pa_insert_NIVMEN00 but does not run it. The argument order is
    ''' ParentId, Code, OptionName, Description, active flag, SystemId, Permit, shortcut flag and
    ''' ProgramCode, and it must match the procedure's parameters. Text values go through sqlEscape
    ''' and are quoted. Numbers are concatenated unquoted, and booleans become 1 or 0. Example:
    ''' ParentId 5, active, SystemId 1, Permit 1, not a shortcut gives exec Pa_insert_NIVMEN00
    ''' 5,'…','…','…',1,1,1,0,'…'.
    ''' </summary>
    Public Function GetInsertScript(Menu As CLS_MenuInfo) As String
        Dim insertScript As String
        If (Menu Is Nothing) = False Then


            With Menu
                insertScript = "exec Pa_insert_NIVMEN00 " &
                                    .ParentId &
                                        ",'" & sqlEscape(.Code) &
                                    "','" & sqlEscape(.OptionName) &
                                        "','" & sqlEscape(.Description) &
                                            "'," & IIf(.IsActive = True, 1, 0) &
                                        "," & .SystemId &
                                       "," & .Permit &
                                      "," & IIf(.IsShortcut = True, 1, 0) &
                                                ",'" & sqlEscape(.ProgramCode) &
                                                "'"
            End With


        Else
            ' Insert calls this inside its own Try, so a null menu reaches its caller with the
            ' generic exception prefix added in front of this message.
            Throw New Exception("No es posible crear la instrucci&oacute;n SQL para un elemento de menu cuya informaci&oacute;n es nula.")
        End If

        Return insertScript

    End Function

    Public Function Insert(ByVal Menu As CLS_MenuInfo) As Integer

        Try

            ' The first value the procedure selects is taken as the new item's id and converted to
            ' Integer.
            Dim Id As Integer = SQL.SQLDisconectedSchema.ExecuteScalar(GetInsertScript(Menu), ConnectionString)

            Return Id
        Catch ex As Exception
            Dim Message As String = String.Format("Ha ocurrido una excepci&oacute;n: {0}", ex.Message)
            Console.WriteLine(Message)
            ' Only the message text survives here; the original exception type and stack trace are
            ' not carried into the new exception.
            Throw New Exception(Message)
        End Try


    End Function


    Public Function Update(ByVal Menu As CLS_MenuInfo) As Integer
        Try
            If (Menu Is Nothing) = False Then


                With Menu
                    ' Uses the same argument order as GetInsertScript, with the item's Id appended
                    ' last to choose the row to change. The returned number is the first value the
                    ' procedure selects.
                    Dim Rows As Integer = SQL.SQLDisconectedSchema.ExecuteScalar(String.Format("exec [Pa_Update_NIVMEN00] {0},'{1}','{2}','{3}',{4},{5},{6},{7},'{8}',{9}", .ParentId, sqlEscape(.Code), sqlEscape(.OptionName), sqlEscape(.Description), IIf(.IsActive = True, 1, 0), .SystemId, .Permit, IIf(.IsShortcut = True, 1, 0), sqlEscape(.ProgramCode), .Id), ConnectionString)

                    Return Rows
                End With
            Else
                ' Because this is thrown inside the Try, the caller sees it wrapped with the
                ' generic prefix.
                Throw New Exception("No es posible crear la instrucci&oacute;n SQL para un elemento de menu cuya informaci&oacute;n es nula.")
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("Ha ocurrido una excepci&oacute;n: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try

    End Function


    ''' <summary>
    ''' Requires a positive Id. An item with Id 0 or less is rejected in the same way as a null one,
    ''' and nothing is deleted. The work is passed to the integer overload, and its message is
    ''' wrapped again by this catch.
    ''' </summary>
    Public Function Delete(ByVal Menu As CLS_MenuInfo) As Integer
        Try

            If (Menu Is Nothing) = False AndAlso Menu.Id > 0 Then
                Dim Rows As Integer = Delete(Menu.Id)
                Return Rows
            Else
                Throw New Exception("No es posible crear la instrucci&oacute;n SQL para un elemento de menu cuya informaci&oacute;n es nula.")
            End If

        Catch ex As Exception
            Dim Message As String = String.Format("Ha ocurrido una excepci&oacute;n al eliminar el elemento del men&uacute;: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
    End Function

    ''' <summary>
    ''' First reads the NIVACC00 rows whose almacc equals this id. If there are any, each row's
    ''' EstadoId is deleted through a recursive call to this overload. If there are none, the item's
    ''' children and its NIVACC00 rows are removed. After either branch, the NIVMEN00 row itself is
    ''' deleted, and the affected-row count is returned through the function name.
    ''' </summary>
    Public Function Delete(ByVal MenuId As Integer) As Integer
        Try
            Dim Tables As DataTable = SqlHelper.ExecuteDatatable(String.Format("select * From NIVACC00 Where almacc = {0}", MenuId.ToString), ConnectionString)
            If Tables IsNot Nothing Then
                If Tables.Rows.Count > 0 Then
                    For Each Row As DataRow In Tables.Rows
                        ' Each recursive call runs the same NIVACC00 lookup with the child's id,
                        ' so the deletion goes as deep as those rows chain.
                        Delete(Row.Item("EstadoId"))
                    Next
                Else
                    'OJO La funcionalidad se expande al borrar las referencias del menu
                    SqlHelper.ExecuteNonQuery(String.Format("Delete From nivmen00 Where ValorAsociadoId = {0}", MenuId.ToString), ConnectionString)
                    ' The child and NIVACC00 deletions run only in the branch where no NIVACC00
                    ' rows were found.
                    SqlHelper.ExecuteNonQuery(String.Format("Delete From nivacc00 Where almacc = {0}", MenuId.ToString), ConnectionString)
                End If
                ' Runs in both branches. If the lookup table came back Nothing, this line is
                ' skipped and the function returns its default 0.
                Delete = SqlHelper.ExecuteNonQuery(String.Format("Delete From NIVMEN00 Where estadoId = {0}", MenuId), ConnectionString)
            End If

        Catch ex As Exception
            Dim Message As String = String.Format("Ha ocurrido una excepci&oacute;n al eliminar el elemento del men&uacute;: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try

    End Function

    ''' <summary>
    ''' A missing id returns a new, empty CLS_MenuInfo rather than Nothing, so callers cannot detect
    ''' absence with a Nothing check.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As CLS_MenuInfo
        Dim Menu As CLS_MenuInfo = Nothing
        Try
            Dim Tables As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable("Select * FROM NIVMEN00 WHERE ESTADOID = " & Id, ConnectionString)
            If Tables IsNot Nothing AndAlso Tables.Rows.Count > 0 Then

                Dim Row As DataRow = Tables.Rows(0)
                Menu = GetEntityObject(Row)
            Else
                Menu = New CLS_MenuInfo
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("Ha ocurrido una excepci&oacute;n al obtener el elemento de menu: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try

        Return Menu
    End Function


    ''' <summary>
    ''' Despite its name, returns the EstadoId of the first row that matches the option name,
    ''' program code, active flag and parent id. It returns 0 when no row matches, and also when the
    ''' table comes back Nothing, because execution falls out of the If.
    ''' </summary>
    Public Function GetEntityObject(ByVal MenuInfo As CLS_MenuInfo) As Integer

        Try

            Dim query As New StringBuilder
            query.AppendLine(String.Format("Select * FROM NIVMEN00 WHERE 1=1"))
            query.AppendLine(String.Format(" AND {0}='{1}'", "OPDMEN", sqlEscape(MenuInfo.OptionName)))
            query.AppendLine(String.Format(" AND {0}='{1}'", "PRGMEN", sqlEscape(MenuInfo.ProgramCode)))
            ' IsActive is formatted as text inside quotes, so a True value is compared as 'True'.
            ' ParentId is quoted the same way.
            query.AppendLine(String.Format(" AND {0}='{1}'", "ACTMEN", MenuInfo.IsActive))
            query.AppendLine(String.Format(" AND {0}='{1}'", "valorAsociadoId", MenuInfo.ParentId))
            Dim Tables As DataTable = SQL.SQLDisconectedSchema.ExecuteDatatable(query.ToString, ConnectionString)


            If Tables IsNot Nothing Then

                If Tables.Rows.Count > 0 Then
                    Dim Item As CLS_MenuInfo = GetEntityObject(Tables.Rows.Item(0))
                    Return Item.Id
                Else
                    Return 0
                End If

            End If
        Catch ex As Exception
            ' Unlike most methods here, this catch writes nothing to the console.
            Throw New Exception(String.Format("Ha ocurrido una excepci&oacute;n al obtener el id del men&uacute;: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Maps one NIVMEN00 row onto a new CLS_MenuInfo. Numeric and flag columns are copied only when
    ''' they are not DBNull, so the entity keeps its defaults otherwise. Text columns go through
    ''' ToString and Trim, so a DBNull becomes an empty string. Every column named here must exist
    ''' in the row's table, or the indexer throws.
    ''' </summary>
    Public Function GetEntityObject(Row As DataRow) As CLS_MenuInfo

        Try
            If Row IsNot Nothing Then
                Dim Menu As New CLS_MenuInfo
                With Menu

                    If Not IsDBNull(Row("ESTADOID")) Then .Id = CInt(Row("ESTADOID"))
                    If Not IsDBNull(Row("VALORASOCIADOID")) Then .ParentId = CInt(Row("VALORASOCIADOID"))

                    .Code = Row("CODIGOMENU").ToString.Trim

                    .OptionName = Row("OpdMen").ToString.Trim

                    .Description = Row("DESMEN").ToString.Trim

                    If Not IsDBNull(Row("ActMen")) Then .IsActive = CBool(Row("ActMen"))
                    If Not IsDBNull(Row("ALMACC")) Then .SystemId = CInt(Row("ALMACC"))
                    If Not IsDBNull(Row("NIDACC")) Then .Permit = CInt(Row("NIDACC"))
                    If Not IsDBNull(Row("SHRTMEN")) Then .IsShortcut = CBool(Row("SHRTMEN"))


                    .ProgramCode = Row("PRGMEN").ToString.Trim

                End With
                Return Menu
            Else
                ' Thrown inside the Try, so this message reaches the caller wrapped in the
                ' "obtener el elemento" prefix.
                Throw New Exception("No es posible crear la instrucci&oacute;n SQL para un elemento de menu cuya informaci&oacute;n es nula.")
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("Ha ocurrido una excepci&oacute;n al obtener el elemento de menu: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds a WHERE clause from each property of Menu that differs from a freshly built
    ''' CLS_MenuInfo, so default values mean "no filter". Conditions are joined with AND, and text
    ''' fields use LIKE, so callers can pass wildcards. Results are ordered by valorAsociadoId.
    ''' Returns Nothing, not an empty list, when the argument is Nothing or when no row matches.
    ''' </summary>
    Public Function FindBy(ByVal Menu As CLS_MenuInfo) As List(Of CLS_MenuInfo)
        Dim lista As List(Of CLS_MenuInfo) = Nothing
        Try

            If (Menu Is Nothing) = False Then
                ' option2 supplies the default values used as the no-filter baseline, so a
                ' property equal to its default can never be used as a search condition.
                Dim option2 As New CLS_MenuInfo

                Dim query As New StringBuilder
                With Menu
                    ' Code, Description and OptionName are compared trimmed and
                    ' case-insensitively, but the condition uses the untrimmed value as the caller
                    ' gave it.
                    If .Code.Trim.ToUpper <> option2.Code.Trim.ToUpper Then
                        ' " AND " is added only once something has already been written, so the
                        ' first condition has no leading AND.
                        If Not String.IsNullOrEmpty(query.ToString.Trim) Then query.Append(" AND ")
                        query.Append(String.Format("CODIGOMENU LIKE '{0}'", sqlEscape(.Code)))
                    End If
                    If .Description.Trim.ToUpper <> option2.Description.Trim.ToUpper Then
                        If Not String.IsNullOrEmpty(query.ToString.Trim) Then query.Append(" AND ")
                        query.Append(String.Format("DesMen LIKE '{0}'", sqlEscape(.Description)))
                    End If
                    If .Id <> option2.Id Then
                        If Not String.IsNullOrEmpty(query.ToString.Trim) Then query.Append(" AND ")
                        query.Append(String.Format("EstadoId = {0}", .Id))
                    End If
                    If .ParentId <> option2.ParentId Then
                        If Not String.IsNullOrEmpty(query.ToString.Trim) Then query.Append(" AND ")
                        query.Append(String.Format("valorAsociadoId = {0}", .ParentId))
                    End If
                    If .OptionName.Trim.ToUpper <> option2.OptionName.Trim.ToUpper Then
                        If Not String.IsNullOrEmpty(query.ToString.Trim) Then query.Append(" AND ")
                        query.Append(String.Format("OpdMen LIKE '{0}'", sqlEscape(.OptionName)))
                    End If
                    If .Permit <> option2.Permit Then
                        If Not String.IsNullOrEmpty(query.ToString.Trim) Then query.Append(" AND ")
                        query.Append(String.Format("nidacc = {0}", .Permit))
                    End If
                    If .ProgramCode <> option2.ProgramCode Then
                        If Not String.IsNullOrEmpty(query.ToString.Trim) Then query.Append(" AND ")
                        query.Append(String.Format("PrgMen LIKE '{0}'", sqlEscape(.ProgramCode)))
                    End If

                    If .ProgramCode <> option2.ProgramCode Then
                        If Not String.IsNullOrEmpty(query.ToString.Trim) Then query.Append(" AND ")
                        query.Append(String.Format("PrgMen LIKE '{0}'", sqlEscape(.ProgramCode)))
                    End If

                    ' SystemId is matched against the almacc column.
                    If .SystemId <> option2.SystemId Then
                        If Not String.IsNullOrEmpty(query.ToString.Trim) Then query.Append(" AND ")
                        query.Append(String.Format("almacc = {0}", .SystemId))
                    End If

                End With

                ' When no property differs from the defaults, the query reads the whole table.
                If query.ToString.Trim <> String.Empty Then
                    query = New StringBuilder(String.Format("Select * FROM NIVMEN00 Where {0}", query.ToString))
                Else
                    query = New StringBuilder("Select * FROM NIVMEN00")
                End If

                ' The ORDER BY is appended after the optional WHERE clause, so it applies in both
                ' cases.
                Dim table As DataTable = SqlHelper.ExecuteDatatable(String.Format("{0} Order by ValorAsociadoId", query.ToString), ConnectionString)


                If table IsNot Nothing Then
                    If table.Rows.Count > 0 Then
                        lista = New List(Of CLS_MenuInfo)
                        For Each Row As DataRow In table.Rows

                            lista.Add(GetEntityObject(Row))
                        Next
                    End If
                End If
            Else
                Console.WriteLine("No es posible buscar criterios, dado que la referencia de la entidad es nula.")
            End If
        Catch ex As Exception
            Dim Message As String = String.Format("Ha ocurrido una excepci&oacute;n al obtener el listado de entidades del m&oacute;dulo de Seguridad: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)

        End Try

        Return lista
    End Function


    ''' <summary>
    ''' Crea un elemento del menu de acuerdo a la estructura del elemento padre
    ''' </summary>
    Public Function CreateMenuItem(MenuConfig As CLS_MenuInfo, OptionConfig As CLS_MenuOptionInfo) As Integer
        ' Runs its steps in a fixed order on one connection and transaction. It works out the new
        ' path from the siblings and inserts the menu row, reading back its EstadoId. It then
        ' grants permission rows to each level-1 user. For active items with option data, it also
        ' replaces the screen row in NIVFIL00. Returns the new EstadoId, 0 after a caught failure,
        ' or 0 without touching the database when MenuConfig is Nothing.
        Try
            If MenuConfig IsNot Nothing Then
                Dim Result As Object = Nothing
                Dim Connection As SqlConnection
                Dim Transaction As SqlTransaction

                ' When SqlHelper.CHKConnections is Nothing, this method opens and owns its
                ' connection and transaction and must finish them in Finally. Otherwise it joins
                ' the pair supplied by GetCHKConnections and leaves the commit and close to that
                ' owner.
                If SqlHelper.CHKConnections Is Nothing Then
                    Connection = New SqlConnection(ConnectionString)
                    Connection.Open()
                    Transaction = Connection.BeginTransaction(IsolationLevel.ReadCommitted)
                Else
                    With SqlHelper.GetCHKConnections(ConnectionString)
                        Connection = .Item1
                        Transaction = .Item2
                    End With
                End If
                Dim AlertError As Boolean
                Try
                    ' The DESC order puts the highest sibling code first, and ExecuteScalar keeps
                    ' only that first value.
                    Dim paths = SqlHelper.ExecuteScalar(String.Format("SELECT PrgMen From NIVMEN00 WHERE ValorAsociadoId = {0} ORDER BY PrgMen DESC", MenuConfig.ParentId), Connection, Transaction)

                    If paths IsNot Nothing AndAlso Not IsDBNull(paths) AndAlso CStr(paths).Length > 0 Then
                        Dim Carray As Char() = CStr(paths).ToCharArray()
                        ' Increments only the character code of the last character in the highest
                        ' sibling code. Example: siblings "0101" and "0102" give "0102", whose '2'
                        ' becomes '3', so the new code is "0103". There is no carry into earlier
                        ' positions, so after '9' comes ':'.
                        Carray.SetValue(Chr(Asc(CStr(paths)(CStr(paths).Length - 1)) + 1), Carray.Length - 1)
                        Dim Newpath As String = New String(Carray)
                        paths = Newpath
                    Else

                        'Determine and asociate a new relative path to the menu item
                        If MenuConfig.ParentId = 0 Then
                            ' The first child at the root gets "01". The first child of another
                            ' parent gets the parent's code plus "01", so parent "01" gives
                            ' "0101". If the parent has no code, paths keeps the value returned by
                            ' the first query.
                            paths = "01"
                        Else
                            Dim Pathspah = SqlHelper.ExecuteScalar(String.Format("SELECT PrgMen From NIVMEN00 WHERE EstadoId = {0}", MenuConfig.ParentId), Connection, Transaction)
                            If Pathspah IsNot Nothing AndAlso Not IsDBNull(Pathspah) AndAlso CStr(Pathspah).Length > 0 Then
                                paths = String.Format("{0}01", Pathspah)
                            End If
                        End If
                    End If

                    ' The computed path is stored in Code, not ProgramCode, and it is what
                    ' GetInsertScript sends as the code argument.
                    MenuConfig.Code = paths

                    Dim sb As New StringBuilder()

                    ' This runs before the menu insert in the same batch, so it only copies rows
                    ' with this parent and option name that already existed.
                    sb.AppendLine(String.Format("insert into nivacc00 (almacc,nidacc,valorAsociadoId,OpdMen) select 1,1,EstadoId,OpdMen from nivmen00 where valorAsociadoId ={0} and OpdMen=N'{1}'", MenuConfig.ParentId, sqlEscape(MenuConfig.OptionName)))

                    sb.AppendLine("Begin")
                    sb.AppendLine(GetInsertScript(MenuConfig))
                    sb.AppendLine("End")
                    sb.AppendLine("--Recupero el ultimo ID de INSERT")

                    ' Reads the id back by parent and option name, so when several rows share that
                    ' pair, the result is whichever row the server returns first.
                    sb.AppendLine(String.Format("Select EstadoId from NIVMEN00 Where ValorAsociadoId ={0} and OpdMen=N'{1}'", MenuConfig.ParentId, sqlEscape(MenuConfig.OptionName)))


                    Result = SqlHelper.ExecuteScalar(sb.ToString, Connection, Transaction)

                    ' Permissions and screen data are written only when a numeric id came back.
                    If Result IsNot Nothing AndAlso Not IsDBNull(Result) AndAlso IsNumeric(Result) Then
                        Dim User As New CLS_User
                        ' Each user that FindBy returns for Level 1 gets a NIVPER00 permission row
                        ' for the new item.
                        Dim lista As List(Of CLS_UserInfo) = User.FindBy(New CLS_UserInfo With {.Level = 1})

                        'Add Permits to first super administrator
                        If lista IsNot Nothing AndAlso lista.Count > 0 Then
                            For Each Item As CLS_UserInfo In lista
                                sb = New StringBuilder
                                sb.AppendLine(String.Format("insert into nivper00 (Coduse,estadoId,nidper) values (N'{0}','{1}',1);", sqlEscape(Item.Initials), Result.ToString))
                                sb.AppendLine("update Nivper00 set Pwdper = convert(varbinary(255),'<default-password>') Where Pwdper is Null")
                                sb.AppendLine(String.Format("update nivper00 set pwper2 =  ENCRYPTBYPASSPHRASE('<passphrase>',CONVERT([nvarchar](255),N'{0}')) where estadoId = '{1}' and pwper2 is null", sqlEscape(Item.Initials), Result.ToString))
                                ' Runs in the same transaction. When this method owns the
                                ' transaction, a failure for one user rolls back the whole item.
                                SqlHelper.ExecuteNonQuery(sb.ToString, Connection, Transaction, 0)
                            Next
                        End If


                        'Add Screen id to option permit
                        If MenuConfig.IsActive AndAlso OptionConfig IsNot Nothing Then
                            Dim objScreen As New CLS_FILE01


                            ' Links the option data to the new item before its insert text is
                            ' built from it.
                            OptionConfig.MenuId = CInt(Result)


                            sb = New StringBuilder
                            ' Clears any existing NIVFIL00 row for this Codpro first, so the
                            ' insert does not sit beside an earlier row for the same item.
                            sb.AppendLine(String.Format("delete nivfil00 Where Codpro = {0}", Result.ToString))
                            sb.AppendLine("Begin")
                            sb.AppendLine(objScreen.GetInsertString(OptionConfig))
                            sb.AppendLine(("End"))


                            ' The command runs on the same connection and transaction, so the
                            ' screen row commits or rolls back together with the menu row.
                            Dim command As New SqlCommand(sb.ToString, Connection, Transaction)
                            Try
                                ' @Icon and @FileData are added only when the matching value is set.
                                If OptionConfig.Icon IsNot Nothing Then
                                    command.Parameters.AddWithValue("@Icon", OptionConfig.Icon)
                                End If
                                If OptionConfig.FileData IsNot Nothing Then
                                    command.Parameters.AddWithValue("@FileData", OptionConfig.FileData)
                                End If
                                Dim Id As Object = command.ExecuteScalar
                            Finally
                                CType(command, IDisposable).Dispose()
                            End Try
                        End If

                    End If

                Catch ex As Exception
                    ' Failures here are logged to the event log and not rethrown; the work is
                    ' rolled back and CInt(Nothing) makes the method return 0.
                    AlertError = True
                    Result = Nothing
                    CLS_EventLog.WriteToEventLog(ex.Message, "Crear elemento de menu", EventLogEntryType.[Error], "Welravia")
                Finally
                    If SqlHelper.CHKConnections Is Nothing Then
                        ' Commits only for a numeric, non-negative result with no caught error.
                        ' Anything else rolls back.
                        If Result IsNot Nothing AndAlso Not IsDBNull(Result) AndAlso IsNumeric(Result) AndAlso Result >= 0 AndAlso Not AlertError Then
                            Transaction.Commit()
                        Else
                            Transaction.Rollback()
                        End If
                        If Connection IsNot Nothing Then
                            ' Only an owned connection is closed. A supplied connection is left
                            ' open for its owner.
                            Connection.Close()
                        End If
                    End If
                End Try
                Return CInt(Result)
            End If

        Catch ex As Exception
            ' Reached only by errors outside the inner Try, such as opening the connection or
            ' starting the transaction.
            Dim Message As String = String.Format("Ha ocurrido una excepci&oacute;n al crear un elemento de men&uacute;: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try

    End Function


    Public Function GetSimpleMenuTable() As DataTable
        Dim Tabla As DataTable

        Try

            Dim sb As New StringBuilder
            ' Placeholder {0} is "V" and {1} is valorAsociadoId, so the label is "V" followed by
            ' 30 spaces per parent id, then up to 100 characters of OpdMen. A parent id of 2 gives
            ' 60 spaces. The third argument is not referenced.
            sb.Append(String.Format("Select '{0}' + Space({1} * 30) + Substring(OpdMen,1,100) as Opcion,EstadoId from NIVMEN00 ", "V", "valorAsociadoId", "V000"))
            ' {0} is not referenced, so the filter becomes PRGMEN LIKE 'V%' And ACTMEN = 'True',
            ' which selects active items whose code starts with V.
            sb.Append(String.Format("WHERE PRGMEN LIKE '{1}' And {2}= 'True'", "OPDMEN", "V%", "ACTMEN"))
            sb.Append(" ORDER BY PRGMEN ASC")
            ' The text starts with "--", so the server reads it as a SQL comment and it does not
            ' change the result.
            sb.Append(String.Format(" --{0}", "V000"))

            Tabla = SqlHelper.ExecuteDatatable(sb.ToString, ConnectionString, 99)
        Catch ex As Exception
            Dim Message As String = String.Format("Ha ocurrido una excepci&oacute;n al obtener la tabla de elementos de menu: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try

        Return Tabla


    End Function

    ''' <summary>
    ''' Sends two SELECT statements in one batch. The first returns items with valorAsociadoId up to
    ''' 127 and a PrgMen of 4 to 6 characters, ordered by PrgMen. The second returns the EstadoId of
    ''' the row whose PrgMen is 'V000'. There is no Try, so errors reach the caller unchanged.
    ''' </summary>
    Public Function GetTreeMenuTable() As DataTable

        Dim sb As New StringBuilder("Select valorAsociadoId,OpdMen,EstadoId,PrgMen from nivmen00 Where valorAsociadoId <= 127")
        ' This line break keeps "127" from running straight into the following "AND".
        sb.AppendLine()
        sb.AppendLine("AND LEN(prgmen) between 4 and 6")
        sb.AppendLine("Order by prgmen")
        sb.AppendLine(String.Format("Select EstadoId, '{0}' as PrgMen From Nivmen00 Where prgmen = '{0}'", "V000"))
        Dim Table As DataTable = Nothing
        Table = SqlHelper.ExecuteDatatable(sb.ToString, ConnectionString)
        Return Table


    End Function


    ''' <summary>
    ''' Runs four statements as one batch. Children of matching items are moved under parent 1, and
    ''' matching items get NrdMen = -1. Those items are then deleted, first by exact match and then
    ''' by LIKE. Always returns True. There is no Try, so errors reach the caller unchanged.
    ''' </summary>
    Public Function DeleteSatelliteMenu(ProgramCode As String) As Boolean

        Dim sb As New StringBuilder

        sb.AppendLine(String.Format("Update nivmen00 Set valorAsociadoId = 1 Where valorAsociadoId IN (Select EstadoId from nivmen00 where prgmen Like '{0}')", sqlEscape(ProgramCode)))
        ' Only {1} is referenced, so the "V499" argument has no effect on the statement.
        sb.AppendLine(String.Format("Update Nivmen00 Set NrdMen = -1 Where prgmen Like '{1}'", "V499", sqlEscape(ProgramCode)))


        sb.AppendLine(String.Format("Delete From NivMen00 Where {0} = '{1}'", "PRGMEN", sqlEscape(ProgramCode)))
        sb.AppendLine(String.Format("Delete From NivMen00 Where {0} Like '{1}'", "PRGMEN", sqlEscape(ProgramCode)))


        SqlHelper.ExecuteNonQuery(sb.ToString, ConnectionString)

        Return True
    End Function

    Public Function GetIdNIVMEN00(OptionTypeId As Integer) As Integer
        ' The integer is formatted into a LIKE pattern with no wildcard, so it matches children of
        ' item 1 whose PrgMen equals the number's digits, for example 12 matches '12'.
        Return CInt(SqlHelper.ExecuteScalar(String.Format("Select EstadoId from NivMen00 where ValorAsociadoId = 1 AND prgmen LIKE '{0}'", OptionTypeId).ToString, ConnectionString))

    End Function

    ''' <summary>
    ''' Computes the next child path with the same rules as CreateMenuItem, on its own connection
    ''' and outside any transaction. Nothing is written, so the returned code is not reserved for
    ''' the caller.
    ''' </summary>
    Public Function GetOrderMenu(ParentId As Integer) As String
        Try
            Using Data As SqlConnection = New SqlConnection(ConnectionString)
                Data.Open()
                Dim sqlInsert As String = String.Format("SELECT PrgMen From NIVMEN00 WHERE ValorAsociadoId = {0} ORDER BY PrgMen DESC", ParentId)
                Dim paths As Object
                Using comando As New SqlCommand(sqlInsert, Data)
                    paths = comando.ExecuteScalar
                End Using
                If paths IsNot Nothing AndAlso Not IsDBNull(paths) AndAlso CStr(paths).Length > 0 Then


                    Dim Carray As Char() = CStr(paths).ToCharArray()
                    Carray.SetValue(Chr(Asc(CStr(paths)(CStr(paths).Length - 1)) + 1), Carray.Length - 1)
                    Dim Newpath As String = New String(Carray)
                    paths = Newpath

                Else

                    'Determine and asociate a new relative path to the menu item
                    If ParentId = 0 Then
                        paths = "01"
                    Else
                        sqlInsert = String.Format("SELECT PrgMen From NIVMEN00 WHERE EstadoId = {0}", ParentId)
                        Dim oPaths As Object
                        Using ComandoPath As New SqlCommand(sqlInsert, Data)
                            oPaths = ComandoPath.ExecuteScalar
                        End Using
                        If oPaths IsNot Nothing AndAlso Not IsDBNull(oPaths) AndAlso CStr(oPaths).Length > 0 Then
                            paths = String.Format("{0}01", oPaths)
                        End If

                    End If
                End If


                Data.Close()

                Return paths
            End Using

        Catch ex As Exception
            Throw New Exception(String.Format("Ha ocurrido un error al obtener el ultimo hijo del menu: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing for an id of 0 or less without querying. Otherwise it returns the PrgMen of
    ''' that item.
    ''' </summary>
    Public Function FindProgramCodeItem(ItemId As Integer) As String
        Try


            If ItemId > 0 Then
                Dim path As String = SqlHelper.ExecuteScalar(String.Format("Select PrgMen From NIVMEN00 Where EstadoId = {0}", ItemId), ConnectionString)
                Return path
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("Ha ocurrido un error al obtener el codigo de programa: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the estadoId for an exact PrgMen match. A null or empty code skips the query and
    ''' returns the default 0.
    ''' </summary>
    Public Function ExistProgramCode(ProgramCode As String) As Integer
        Try


            If String.IsNullOrEmpty(ProgramCode) = False Then
                Dim ItemId As Integer = SqlHelper.ExecuteScalar(String.Format("Select estadoId From NIVMEN00 Where prgmen = '{0}'", sqlEscape(ProgramCode)), ConnectionString)
                Return ItemId
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Ha ocurrido un error al obtener el identificador de programa: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Detaches items by setting valorAsociadoId to 0 on each row whose presentado value is not in
    ''' the list. The ids are joined with commas, so {3,7} gives Not in (3,7). An empty or Nothing
    ''' list does nothing, which keeps the update from touching every row.
    ''' </summary>
    Public Sub RemoveMissingItem(ListMenu As List(Of Integer))
        Try
            If (ListMenu Is Nothing) = False AndAlso ListMenu.Count > 0 Then
                Dim Parameters As String = String.Join(",", ListMenu.ToArray())
                Dim Query As String = String.Format("Update NIVMEN00 set valorAsociadoId = 0 Where presentado Not in ({0})", Parameters)

                Dim path As String = "C:\App Configs\SaveLogs.txt"
                ' The statement is written to a text file through CLS_FileAccess before it runs.
                ' If that write throws, the update is not executed.
                CLS_FileAccess.WriteTextFile(path, Query)

                SqlHelper.ExecuteNonQuery(Query, ConnectionString)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Ha ocurrido un error al remover los elementos ausentes del menu: {0}", ex.Message))

        End Try
    End Sub

    ''' <summary>
    ''' Same as the overload above, but limited to rows whose prgmen matches the Parent pattern. It
    ''' also deletes NIVPER00 rows with the same filter. The two statements run separately with no
    ''' shared transaction, so a failure in the second leaves the first applied.
    ''' </summary>
    Public Sub RemoveMissingItem(Parent As String, ListMenu As List(Of Integer))
        Try
            If (ListMenu Is Nothing) = False AndAlso ListMenu.Count > 0 Then
                Dim Parameters As String = String.Join(",", ListMenu.ToArray())


                SqlHelper.ExecuteNonQuery(String.Format("Update NIVMEN00 set valorAsociadoId = 0 Where prgmen Like '{0}' And  presentado Not in ({1})", sqlEscape(Parent), Parameters), ConnectionString)
                SqlHelper.ExecuteNonQuery(String.Format("delete nivper00 Where prgmen Like '{0}' And  presentado Not in ({1})", sqlEscape(Parent), Parameters), ConnectionString)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Ha ocurrido un error al remover los elementos ausentes del menu: {0}", ex.Message))

        End Try
    End Sub

End Class
End Namespace
