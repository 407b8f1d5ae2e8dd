Imports System.Text
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.ABCP.EntityObjects
Imports LORVAVEX.PROCNASA.Funciones

Namespace ABCP.DataLayer
    ''' <summary>
    ''' Clase de capa de datos que interactua directamente con la tabla de usuarios
    ''' </summary>
    Public Class CLS_User

        ''' <summary>
        ''' Takes the connection string from the global configuration when one is loaded; otherwise
        ''' ConnectionString stays Nothing, and every later query passes Nothing to SqlHelper until
        ''' the property is assigned.
        ''' </summary>
        Public Sub New()
            If (PROCNASA.GLOBAL.CONFIG IsNot Nothing) Then
                ConnectionString = PROCNASA.GLOBAL.CONFIG.PassConnectionString
            End If
        End Sub

        ''' <summary>
        ''' Lets a caller name the database directly, skipping the global configuration; every query
        ''' and command below reads this one property.
        ''' </summary>
        Public Sub New(ByVal ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        ''' <summary>
        ''' Shared by every data method in the class, so changing it between calls redirects later
        ''' reads and writes to another database.
        ''' </summary>
        Public Property ConnectionString As String

        ''' <summary>
        ''' Regresa una entidad de tipo CLS_User
        ''' </summary>
        ''' <returns>Objeto de entidad</returns>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_UserInfo
            Dim Datos As DataTable
            Try
                ' Id is an Integer, so it is formatted into the SelectById template with no
                ' escaping, unlike the text lookups.
                Datos = SqlHelper.ExecuteDatatable(String.Format(SelectById, Id), ConnectionString)

                If Datos IsNot Nothing Then
                    If Datos.Rows.Count > 0 Then
                        ' When several rows match, only the first is mapped; row mapping goes
                        ' through the DataRow overload, so a mapping failure is wrapped twice with
                        ' ErrorSelect, once there and once here.
                        Return GetEntityObject(Datos.Rows(0))
                    End If
                End If

                ' Returns Nothing, not an exception, both when the helper returns no table and
                ' when the table has no rows, so callers must test for Nothing.
                Return Nothing

            Catch ex As Exception
                ' Each catch in this class logs the formatted message to the console and throws a
                ' new plain Exception, so the original exception type and stack trace are lost;
                ' callers only see the message text.
                Dim strMsg As String = String.Format(ErrorSelect, ex.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try
        End Function

        ''' <summary>
        ''' Regresa una entidad de tipo CLS_User
        ''' </summary>
        ''' <returns>Objeto de entidad</returns>
        Public Function GetEntityObject(ByVal UserName As String) As CLS_UserInfo
            Dim Datos As DataTable
            Try
                ' A Nothing user name becomes an empty string before escaping, so the lookup runs
                ' against the login column with an empty value instead of failing on Nothing.
                Datos = SqlHelper.ExecuteDatatable(String.Format(SelectBy, FieldLogin, sqlEscape(If(UserName, String.Empty))), ConnectionString)

                If Datos IsNot Nothing Then
                    If Datos.Rows.Count > 0 Then
                        Return GetEntityObject(Datos.Rows(0))
                    End If
                End If

                Return Nothing

            Catch ex As Exception
                Dim strMsg As String = String.Format(ErrorSelect, ex.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try
        End Function

        ''' <summary>
        ''' Regresa una entidad de tipo CLS_User
        ''' </summary>
        ''' <returns>Objeto de entidad</returns>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_UserInfo
            Try
                ' A Nothing row raises ErrorNullEntity inside the Try, so the catch below wraps it
                ' again with ErrorSelect before it reaches the caller.
                If Row IsNot Nothing Then
                    Dim objEntidad As New CLS_UserInfo
                    With objEntidad
                        ' Numeric and date columns are copied only when not DBNull; on a null
                        ' column the property keeps whatever value a new CLS_UserInfo starts with.
                        If Not IsDBNull(Row(FieldChiefId)) Then
                            .ChiefId = CType(Row(FieldChiefId), Integer)
                        End If
                        ' Text columns are read with ToString, which turns DBNull into an empty
                        ' string, so these properties never come back Nothing from a row;
                        ' surrounding spaces are trimmed.
                        .Code = Row(FieldCode).ToString.Trim
                        .Days = Row(FieldDays).ToString.Trim
                        .Email = Row(FieldEmail).ToString.Trim
                        If Not IsDBNull(Row(FieldFinalDay)) Then
                            .FinalDay = CType(Row(FieldFinalDay), Short)
                        End If
                        ' Hour columns also need IsDate to pass, so a non-null value that cannot
                        ' be read as a date is skipped instead of making CType throw.
                        If Not IsDBNull(Row(FieldFinalHour)) AndAlso IsDate(Row(FieldFinalHour)) Then
                            .FinalHour = CType(Row(FieldFinalHour), Date)
                        End If
                        If Not IsDBNull(Row(FieldId)) Then
                            .Id = CType(Row(FieldId), Integer)
                        End If
                        If Not IsDBNull(Row(FieldInitialDay)) Then
                            .InitialDay = CType(Row(FieldInitialDay), Short)
                        End If
                        If Not IsDBNull(Row(FieldInitialHour)) AndAlso IsDate(Row(FieldInitialHour)) Then
                            .InitialHour = CType(Row(FieldInitialHour), Date)
                        End If
                        .Initials = Row(FieldInitials).ToString.Trim
                        If Not IsDBNull(Row(FieldLevel)) Then
                            .Level = CType(Row(FieldLevel), Integer)
                        End If
                        .Login = Row(FieldLogin).ToString.Trim
                        .Name = Row(FieldName).ToString.Trim
                        ' The stored password column is passed through Decodifica_ before it
                        ' reaches the entity; the insert, update and search methods pass the
                        ' entity value through Codifica_ before writing or comparing it.
                        .Password = Decodifica_(Row(FieldPassword).ToString.Trim)
                        If Not IsDBNull(Row(FieldPositionId)) Then
                            .PositionId = CType(Row(FieldPositionId), Integer)
                        End If
                        ' UseMail is set True only when the column equals 1; any other value or
                        ' DBNull leaves the property at its initial value.
                        If Not IsDBNull(Row(FieldUseMail)) AndAlso Row(FieldUseMail) = 1 Then
                            .UseMail = True
                        End If
                    End With
                    Return objEntidad
                Else
                    Throw New Exception(ErrorNullEntity)
                End If
            Catch ex As Exception
                Dim strMsg As String = String.Format(ErrorSelect, ex.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try
        End Function

        ''' <summary>
        ''' Obtiene el script para realizar la inserción
        ''' </summary>
        ''' <param name="User">Objeto de entidad</param>
        ''' <returns>Script que realiza la inserción</returns>
        Public Function GetInsertScript(ByVal User As CLS_UserInfo) As String
            Try
                If User IsNot Nothing Then
                    Dim objStringBuilder As New StringBuilder
                    ' Builds the column list in five calls of three names each, fifteen columns in
                    ' all; Id is not among them, because the new identifier comes back from the
                    ' insert command itself.
                    objStringBuilder.Append(String.Format(Insert_p1, FieldChiefId, FieldCode, FieldDays))
                    objStringBuilder.Append(String.Format(Insert_p2, FieldEmail, FieldFinalDay, FieldFinalHour))
                    objStringBuilder.Append(String.Format(Insert_p2, FieldInitialDay, FieldInitialHour, FieldInitials))
                    objStringBuilder.Append(String.Format(Insert_p2, FieldLevel, FieldLogin, FieldName))
                    objStringBuilder.Append(String.Format(Insert_p3, FieldPassword, FieldPositionId, FieldUseMail))

                    ' Values are appended in exactly the same order as the column names above,
                    ' three per call, so a column added, removed or moved in one list must be
                    ' changed at the same position in the other.
                    objStringBuilder.Append(String.Format(Insert_v1, User.ChiefId, sqlEscape(User.Code), sqlEscape(User.Days)))
                    ' Dates are written as a four-digit year, month and day with no separators, a
                    ' space, then a 24-hour time with seconds, independent of the current
                    ' culture's date format.
                    objStringBuilder.Append(String.Format(Insert_v2, sqlEscape(User.Email), User.FinalDay, Format(User.FinalHour, "yyyyMMdd HH:mm:ss")))
                    objStringBuilder.Append(String.Format(Insert_v3, User.InitialDay, Format(User.InitialHour, "yyyyMMdd HH:mm:ss"), sqlEscape(User.Initials)))
                    objStringBuilder.Append(String.Format(Insert_v3, User.Level, sqlEscape(User.Login), sqlEscape(User.Name)))
                    ' The password is encoded with Codifica_ and then escaped, and the UseMail
                    ' Boolean is written as 1 or 0, matching what GetEntityObject expects when it
                    ' reads the row back.
                    objStringBuilder.Append(String.Format(Insert_v4, sqlEscape(Codifica_(User.Password)), User.PositionId, IIf(User.UseMail, 1, 0)))

                    Return objStringBuilder.ToString
                Else
                    Throw New Exception(ErrorNullEntity)
                End If
            Catch ex As Exception
                Dim strMsg As String = String.Format(ErrorInsert, ex.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try
        End Function

        ''' <summary>
        ''' Obtiene el script para realizar la actualización
        ''' </summary>
        ''' <param name="User">Objeto entidad</param>
        ''' <returns>Script que realiza la actualización</returns>
        Public Function GetUpdateScript(ByVal User As CLS_UserInfo) As String
            Try
                Dim objStringBuilder As New StringBuilder
                ' No Nothing check is made here, so a Nothing user raises a null reference error
                ' that the catch rewraps with ErrorUpdate; Update checks for Nothing before
                ' calling this.
                objStringBuilder.Append(String.Format(Update_F, FieldChiefId, User.ChiefId))
                objStringBuilder.Append(String.Format(Update_t, FieldCode, sqlEscape(User.Code)))
                objStringBuilder.Append(String.Format(Update_t, FieldDays, sqlEscape(User.Days)))
                objStringBuilder.Append(String.Format(Update_t, FieldEmail, sqlEscape(User.Email)))
                objStringBuilder.Append(String.Format(Update_n, FieldFinalDay, User.FinalDay))
                ' Hour values are formatted as text in the same pattern the insert script uses, so
                ' they go through the text template rather than the numeric one.
                objStringBuilder.Append(String.Format(Update_t, FieldFinalHour, Format(User.FinalHour, "yyyyMMdd HH:mm:ss")))
                objStringBuilder.Append(String.Format(Update_n, FieldInitialDay, User.InitialDay))
                objStringBuilder.Append(String.Format(Update_t, FieldInitialHour, Format(User.InitialHour, "yyyyMMdd HH:mm:ss")))
                objStringBuilder.Append(String.Format(Update_t, FieldInitials, sqlEscape(User.Initials)))
                objStringBuilder.Append(String.Format(Update_n, FieldLevel, User.Level))
                objStringBuilder.Append(String.Format(Update_t, FieldLogin, sqlEscape(User.Login)))
                objStringBuilder.Append(String.Format(Update_t, FieldName, sqlEscape(User.Name)))
                objStringBuilder.Append(String.Format(Update_t, FieldPassword, sqlEscape(Codifica_(User.Password))))
                objStringBuilder.Append(String.Format(Update_n, FieldPositionId, User.PositionId))
                ' UseMail is the last assigned column and uses its own template, separate from the
                ' other numeric columns, written as 1 or 0.
                objStringBuilder.Append(String.Format(Update_l, FieldUseMail, IIf(User.UseMail, 1, 0)))
                ' The WHERE condition always matches on Id, and Id is never among the assigned
                ' columns, so an update cannot change a user's identifier.
                objStringBuilder.Append(String.Format(Update_w, FieldId, User.Id))
                Return objStringBuilder.ToString
            Catch ex As Exception
                Dim strMsg As String = String.Format(ErrorUpdate, ex.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try
        End Function

        ''' <summary>
        ''' Inserta un objeto entidad en la base de datos
        ''' </summary>
        ''' <param name="User">Objeto de entidad</param>
        ''' <returns>Identificador del registro generado</returns>
        Public Function Insert(ByVal User As CLS_UserInfo) As Integer
            Try
                If User IsNot Nothing Then
                    Dim ID As Integer

                    ' The insert script is wrapped in the GetXML template and run as a scalar; the
                    ' scalar is converted to Integer and returned as the new record's identifier.
                    ' Errors from script building arrive already wrapped with ErrorInsert and are
                    ' wrapped again with ErrorInsertRow.
                    ID = CType(PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format(GetXML, GetInsertScript(User)), Me.ConnectionString), Integer)

                    Return ID
                Else
                    Throw New Exception(ErrorNullEntity)
                End If
            Catch ex As Exception
                Dim strMsg As String = String.Format(ErrorInsertRow, ex.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try
        End Function

        ''' <summary>
        ''' Actualiza un objeto entidad en la base de datos
        ''' </summary>
        ''' <param name="User">Objeto entidad</param>
        ''' <returns>Identificador del registro actualizado</returns>
        Public Function Update(ByVal User As CLS_UserInfo) As Integer
            Try
                If User IsNot Nothing Then
                    Dim ID As Integer
                    ' The update script is wrapped in GetXMLUpdate and its scalar result converted
                    ' to Integer; script errors are wrapped first with ErrorUpdate, then with
                    ' ErrorUpdateRow.
                    ID = CType(PROCNASA.DataAccess.SqlHelper.ExecuteScalar(String.Format(GetXMLUpdate, GetUpdateScript(User)), Me.ConnectionString), Integer)
                    Return ID
                Else
                    Throw New Exception(ErrorNullEntity)
                End If
            Catch ex As Exception
                Dim strMsg As String = String.Format(ErrorUpdateRow, ex.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try
        End Function

        ''' <summary>
        ''' Obtiene una lista de elementos que coinciden con los criterios indicados
        ''' </summary>
        ''' <returns>Lista de elementos de tipo 'CLS_UserInfo'</returns>
        Public Function FindBy(ByVal User As CLS_UserInfo) As List(Of CLS_UserInfo)
            Dim Datos As DataTable
            Try
                If User IsNot Nothing Then
                    ' A fresh entity supplies the default value of each property; only properties
                    ' of the search object that differ from these defaults become criteria, so a
                    ' property cannot be searched for its default value.
                    Dim objVarios As New CLS_UserInfo
                    Dim strWhere As New StringBuilder

                    With User

                        ' Each criterion is preceded by opAnd only when the clause already holds
                        ' text, so criteria join with AND in code order. Example: a search object
                        ' with only Id 5 and Login "abc" set gives the Id condition, then opAnd,
                        ' then the Login condition.
                        If .ChiefId <> objVarios.ChiefId Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(FindInt, FieldChiefId, .ChiefId))
                        End If
                        ' Text properties are compared trimmed and upper-cased, so a value that
                        ' differs from the default only in spacing or case is not used as a
                        ' criterion.
                        If .Code.ToString.Trim.ToUpper <> objVarios.Code.Trim.ToUpper Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(Find, FieldCode, sqlEscape(.Code)))
                        End If
                        If .Days.ToString.Trim.ToUpper <> objVarios.Days.Trim.ToUpper Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(Find, FieldDays, sqlEscape(.Days)))
                        End If
                        If .Email.ToString.Trim.ToUpper <> objVarios.Email.Trim.ToUpper Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(Find, FieldEmail, sqlEscape(.Email)))
                        End If
                        If .FinalDay <> objVarios.FinalDay Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(FindInt, FieldFinalDay, .FinalDay))
                        End If
                        If .Id <> objVarios.Id Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(FindInt, FieldId, .Id))
                        End If
                        If .InitialDay <> objVarios.InitialDay Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(FindInt, FieldInitialDay, .InitialDay))
                        End If
                        If .Initials.Trim.ToUpper <> objVarios.Initials.Trim.ToUpper Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(Find, FieldInitials, sqlEscape(.Initials)))
                        End If
                        If .Level <> objVarios.Level Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(FindInt, FieldLevel, .Level))
                        End If
                        If .Login.Trim.ToUpper <> objVarios.Login.Trim.ToUpper Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(Find, FieldLogin, sqlEscape(.Login)))
                        End If
                        If .Name.Trim.ToUpper <> objVarios.Name.Trim.ToUpper Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(Find, FieldName, sqlEscape(.Name)))
                        End If
                        ' The password criterion is encoded with Codifica_ before escaping, so it
                        ' is compared in the same form the insert and update scripts store.
                        If .Password.Trim.ToUpper <> objVarios.Password.Trim.ToUpper Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(Find, FieldPassword, sqlEscape(Codifica_(.Password))))
                        End If
                        If .PositionId <> objVarios.PositionId Then
                            If strWhere.ToString.Trim <> String.Empty Then strWhere.Append(opAnd)
                            strWhere.Append(String.Format(FindInt, FieldPositionId, .PositionId))
                        End If
                    End With

                    ' The hour properties and UseMail are never criteria. When no property differs
                    ' from its default, the clause is empty and the SelectFindBy template is still
                    ' run with it.
                    Datos = SqlHelper.ExecuteDatatable(String.Format(SelectFindBy, strWhere.ToString), ConnectionString)

                    If Datos IsNot Nothing Then
                        If Datos.Rows.Count > 0 Then
                            Dim lTmp As New List(Of CLS_UserInfo)

                            ' Each row goes through GetEntityObject, so one row that fails to map
                            ' aborts the whole search and no partial list is returned.
                            For Each dr As DataRow In Datos.Rows
                                lTmp.Add(GetEntityObject(dr))
                            Next

                            ' A list is returned only when rows exist; with no table or no rows,
                            ' execution falls out of the Try and the function returns Nothing, not
                            ' an empty list.
                            Return lTmp
                        End If
                    End If
                Else
                    ' A Nothing search object raises ErrorNullEntity, which the catch below
                    ' rewraps with ErrorSearch.
                    Throw New Exception(ErrorNullEntity)
                End If
            Catch ex As Exception
                Dim strMsg As String = String.Format(ErrorSearch, ex.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try
        End Function

        ''' <summary>
        ''' Regresa un DataTable con la lista de ayuda de usuarios
        '''</summary>
        ''' <returns>DataTable</returns>
        Public Function GetSimpleHelpTable() As DataTable
            Dim dt As DataTable
            Try
                Dim strSQL As String = selectHelpList

                ' The help-list query takes no parameters; the table from the helper is returned
                ' as is, with no check for Nothing or empty results.
                dt = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(strSQL, ConnectionString)

                Return dt
            Catch ex As Exception
                Dim strMsg As String = String.Format(ErrorHelpList, ex.Message)
                Console.WriteLine(strMsg)
                Throw New Exception(strMsg)
            End Try
        End Function

    End Class
End Namespace
