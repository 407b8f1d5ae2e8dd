Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data.SqlClient
Imports System.Text

Namespace eBook.DataLayer.InternalBooks
    Public Class CLS_ProceduresDbDAL
        ''' <summary>
        ''' BookName is the key passed to Functions.GetHeaderTableName, Functions.InsertinBook and
        ''' Functions.UpdateinBook. The header table name and the insert and update targets all come
        ''' from this one value, so changing it redirects every operation in the class.
        ''' </summary>
        Public Const BookName As String = "ProceduresDb"

        Public Const SPBaseName As String = "usp_"
        '
        Public Sub New()
            '
            Me.mstrTableName = Functions.GetHeaderTableName(BookName)
            '
            If Not [GLOBAL].CONFIG Is Nothing Then
                ' ConnectionString is taken from the global configuration only when that object
                ' exists and its system connection string is non-empty. Otherwise it stays Nothing
                ' until a caller assigns it, and every query below uses whatever value it holds at
                ' call time.
                If Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
                    Me.ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
                End If
            End If
        End Sub
        '
        Dim mstrTableName As String
        ''' <summary>
        ''' ConnectionString is public so a caller can replace the configured value after
        ''' construction. GetEntityObjectsByName also hands it to CLS_MAESTRA.
        ''' </summary>
        Public Property ConnectionString As String
        '
        Public Function GetEntityObjects(Row As DataRow) As CLS_ProceduresDbInfo
            ' This overload maps one DataRow into a CLS_ProceduresDbInfo. Every lookup below goes
            ' through it, so a column change only has to be handled here.
            Dim objProceduresInfo As CLS_ProceduresDbInfo = Nothing
            '
            Try
                ' A Nothing row returns Nothing instead of throwing, so the method can be called
                ' safely with whatever row a caller holds.
                If Not Row Is Nothing Then
                    objProceduresInfo = New CLS_ProceduresDbInfo
                    '-----------------------------------------------------------------------------------------
                    With objProceduresInfo
                        ' Each column is copied only when it is not DBNull, so a NULL value leaves
                        ' that property at its default. A column missing from the row makes
                        ' DataRow throw, and the Catch below wraps that error.
                        If Not IsDBNull(Row("Code")) Then
                            .Code = Row("Code")
                        End If
                        If Not IsDBNull(Row("Description")) Then
                            .Description = Row("Description")
                        End If
                        If Not IsDBNull(Row("Id")) Then
                            .Id = Row("Id")
                        End If
                        If Not IsDBNull(Row("Name")) Then
                            .Name = Row("Name")
                        End If
                        If Not IsDBNull(Row("StoredProcedure")) Then
                            .StoredProcedure = Row("StoredProcedure")
                        End If
                    End With
                End If
                '
                Return objProceduresInfo
                '
            Catch ex As Exception
                ' Every data method ends in this same pattern. The message is formatted through
                ' p(18), written to the console, and rethrown as a plain Exception. The new
                ' exception carries only that text, with no InnerException and none of the
                ' original type.
                Dim strError As String = String.Format(p(18), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
        End Function
        ''' <summary>
        ''' Creates a ProceduresInfo object based on the given Id.
        ''' </summary>
        ''' <returns>The ProceduresInfo object.</returns>
        ''' <param name="Id">The Id of ProceduresInfo object to be returned</param>
        Public Function GetEntityObjects(Id As Integer) As CLS_ProceduresDbInfo
            ' Lookup by primary key. An Id of zero or less skips the query entirely and returns
            ' Nothing.
            Dim objProceduresTable As DataTable
            Dim objProceduresInfo As CLS_ProceduresDbInfo = Nothing
            '
            Try
                '
                If Id > 0 Then
                    ' An empty table name throws inside the Try. That exception is caught below,
                    ' so the caller sees the p(70) text wrapped again through p(18).
                    If Not String.IsNullOrEmpty(mstrTableName) Then
                        ' The query is the p(69) template formatted with the table name and the
                        ' Id. Only the first returned row is mapped, so any further rows are
                        ' ignored.
                        objProceduresTable = SqlHelper.ExecuteDatatable(String.Format(p(69), Me.mstrTableName, Id), ConnectionString)
                        If Not objProceduresTable Is Nothing Then
                            If objProceduresTable.Rows.Count > 0 Then
                                objProceduresInfo = GetEntityObjects(objProceduresTable.Rows(0))
                            End If
                        End If
                    Else
                        Throw New Exception(String.Format(p(70), Me.mstrTableName))
                    End If
                End If
                '
            Catch ex As Exception
                Dim strError As String = String.Format(p(18), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
            '
            Return objProceduresInfo
        End Function

        ''' <summary>
        ''' Lookup by the Code column. The value passes through Funciones.sqlEscape before being
        ''' formatted into p(48). The column name is a separate format argument, which lets
        ''' GetEntityObjectsByName reuse the same template with "Name".
        ''' </summary>
        Public Function GetEntityObjects(Code As String) As CLS_ProceduresDbInfo
            Dim objProceduresTable As DataTable
            Dim objProceduresInfo As CLS_ProceduresDbInfo = Nothing
            '
            Try
                '
                If Not String.IsNullOrEmpty(mstrTableName) Then
                    objProceduresTable = SqlHelper.ExecuteDatatable(String.Format(p(48), Me.mstrTableName, "Code", Funciones.sqlEscape(Code)), ConnectionString)
                    If Not objProceduresTable Is Nothing Then
                        ' An empty result returns Nothing rather than throwing, so callers must
                        ' check for Nothing.
                        If objProceduresTable.Rows.Count > 0 Then
                            objProceduresInfo = GetEntityObjects(objProceduresTable.Rows(0))
                        End If
                    End If
                Else
                    Throw New Exception(String.Format(p(70), Me.mstrTableName))
                End If
                '
            Catch ex As Exception
                Dim strError As String = String.Format(p(18), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
            '
            Return objProceduresInfo
        End Function

        ''' <summary>
        ''' Unlike the single-object Code lookup, this uses the p(49) template and maps every
        ''' returned row, so all matches come back.
        ''' </summary>
        Public Function GetEntityLists(Code As String) As List(Of CLS_ProceduresDbInfo)
            Dim objProceduresTable As DataTable
            Dim objProceduresInfos As List(Of CLS_ProceduresDbInfo) = Nothing
            '
            Try
                '
                If Not String.IsNullOrEmpty(mstrTableName) Then
                    ' The Code value is escaped with Funciones.sqlEscape exactly as in the
                    ' single-object lookup.
                    objProceduresTable = SqlHelper.ExecuteDatatable(String.Format(p(49), Me.mstrTableName, "Code", Funciones.sqlEscape(Code)), ConnectionString)
                    '
                    Dim list As New List(Of CLS_ProceduresDbInfo)
                    '
                    For Each row As DataRow In objProceduresTable.Rows
                        list.Add(GetEntityObjects(row))
                    Next
                    ' The list is assigned only after every row has mapped. If any row fails, the
                    ' Catch rethrows and no partial list is returned.
                    objProceduresInfos = list
                Else
                    Throw New Exception(String.Format(p(70), Me.mstrTableName))
                End If
                '
            Catch ex As Exception
                Dim strError As String = String.Format(p(18), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
            '
            Return objProceduresInfos
        End Function
        ''' <summary>
        ''' Creates a list with all the ProceduresInfo objects.
        ''' </summary>
        Public Function GetEntityObjects() As List(Of CLS_ProceduresDbInfo)
            ' The list is created before the query runs. A Nothing or empty table therefore
            ' returns an empty list, never Nothing.
            Dim mlistProcedures As New List(Of CLS_ProceduresDbInfo)
            Dim table As DataTable
            '
            Try
                If Not String.IsNullOrEmpty(Me.mstrTableName) Then
                    ' The full read uses the p(71) template with only the table name as its
                    ' argument.
                    table = SqlHelper.ExecuteDatatable(String.Format(p(71), Me.mstrTableName), ConnectionString)
                    If Not table Is Nothing AndAlso table.Rows.Count > 0 Then
                        For Each row As DataRow In table.Rows
                            mlistProcedures.Add(GetEntityObjects(row))
                        Next
                    End If
                Else
                    ' Here the error text is formatted with BookName, whereas the lookups above
                    ' format it with the empty table name.
                    Throw New Exception(String.Format(p(70), BookName))
                End If
                '
                Return mlistProcedures
            Catch ex As Exception
                Dim strError As String = String.Format(p(18), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
        End Function
        ''' <summary>
        ''' Inserts a ProceduresInfo in the database.
        ''' </summary>
        ''' <param name="ProceduresDbInfo">The ProceduresInfo object to be inserted</param>
        ''' <returns>The result of the insert in the book.</returns>
        Public Function Insert(ProceduresDbInfo As CLS_ProceduresDbInfo) As Integer
            '------------------------------------------------------------------------------------------
            Try
                ' IsValidForInsert either returns True or throws, so this condition really only
                ' filters a Nothing argument. In that case nothing is inserted and the function
                ' returns the Integer default, 0.
                If Not ProceduresDbInfo Is Nothing AndAlso IsValidForInsert(ProceduresDbInfo) Then
                    Dim fieldValues As New List(Of CLS_FieldValues)
                    '
                    With ProceduresDbInfo
                        ' Only the four text fields are sent. Id is not part of the insert list,
                        ' and the value returned by Functions.InsertinBook is passed straight back
                        ' to the caller.
                        fieldValues.Add(New CLS_FieldValues("Code", .Code, FieldType.Texto))
                        fieldValues.Add(New CLS_FieldValues("Description", .Description, FieldType.Texto))
                        fieldValues.Add(New CLS_FieldValues("Name", .Name, FieldType.Texto))
                        fieldValues.Add(New CLS_FieldValues("StoredProcedure", .StoredProcedure, FieldType.Texto))
                    End With
                    '
                    Return Functions.InsertinBook(BookName, fieldValues, Nothing)
                End If
                '
            Catch ex As Exception
                Dim strError As String = String.Format(p(18), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
        End Function
        ''' <summary>
        ''' Updates a ProceduresInfo in the database.
        ''' </summary>
        ''' <param name="ProceduresDbInfo">The ProceduresInfo object to be updated</param>
        ''' <returns>The result of the update in the book.</returns>
        Public Function Update(ProceduresDbInfo As CLS_ProceduresDbInfo) As Integer
            Try
                ' A Nothing argument skips the update and returns 0. No duplicate-name validation
                ' runs on this path.
                If Not ProceduresDbInfo Is Nothing Then
                    Dim fieldValues As New List(Of CLS_FieldValues)
                    '-----------------------------------------------------------------------------------------
                    With ProceduresDbInfo
                        ' Id is sent twice: here as a numeric field, and below as the row key
                        ' passed to Functions.UpdateinBook.
                        fieldValues.Add(New CLS_FieldValues("Id", .Id, FieldType.Numero))
                        fieldValues.Add(New CLS_FieldValues("Code", .Code, FieldType.Texto))
                        fieldValues.Add(New CLS_FieldValues("Description", .Description, FieldType.Texto))
                        fieldValues.Add(New CLS_FieldValues("Name", .Name, FieldType.Texto))
                        fieldValues.Add(New CLS_FieldValues("StoredProcedure", .StoredProcedure, FieldType.Texto))
                    End With
                    '
                    Return Functions.UpdateinBook(BookName, fieldValues, Nothing, ProceduresDbInfo.Id)
                End If
                '
            Catch ex As Exception
                Dim strError As String = String.Format(p(18), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
        End Function
        ''' <summary>
        ''' Deletes a ProceduresInfo from the database.
        ''' </summary>
        ''' <param name="Id">The Id of the ProceduresInfo object to be deleted</param>
        ''' <returns>The value returned by the delete statement.</returns>
        Public Function Delete(Id As Integer) As Integer
            ' intResult receives whatever scalar the p(98) delete statement produces, converted
            ' implicitly to Integer.
            Dim intResult As Integer
            '--------------------------------------------------------------------------------------------------------------
            Try
                If Not String.IsNullOrEmpty(Me.mstrTableName) Then
                    ' The statement is the p(98) template formatted with the table name and the
                    ' Id, then run through ExecuteScalar.
                    intResult = SqlHelper.ExecuteScalar(String.Format(p(98), Me.mstrTableName, Id), ConnectionString)
                    Return intResult
                Else
                    ' As in the full read, the error text uses BookName here.
                    Throw New Exception(String.Format(p(70), BookName))
                End If
            Catch ex As Exception
                Dim strError As String = String.Format(p(18), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
        End Function
        '-----------------------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Creates a DataTable which can be used as help.
        ''' </summary>
        ''' <returns>The DataTable.</returns>
        Public Function GetSimpleTableHelp() As DataTable
            ' Unlike the other readers, an empty table name returns Nothing instead of throwing.
            Dim objProceduresTable As DataTable = Nothing
            '
            Try
                If Not String.IsNullOrEmpty(Me.mstrTableName) Then
                    objProceduresTable = SqlHelper.ExecuteDatatable(String.Format(p(77), Me.mstrTableName), ConnectionString)
                End If
                '
                Return objProceduresTable
                '
            Catch ex As Exception
                ' Only ex.Message is kept, and unlike the other methods nothing is written to the
                ' console.
                Throw New Exception(ex.Message)
            End Try
        End Function
        '-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        '
        ''' <summary>
        ''' Indicates if a objProceduresInfo is valid for inserts.
        ''' </summary>
        ''' <param name="ProceduresInfo">The objProceduresInfo object to be validate.</param>
        ''' <returns>If the object is valid it returns True; Otherwise it throws an exception.</returns>
        Public Function IsValidForInsert(ProceduresInfo As CLS_ProceduresDbInfo) As Boolean
            ' This check runs before Insert builds its field list. A Name that is empty or only
            ' whitespace after trimming is rejected here, before any query is sent.
            With ProceduresInfo
                If .Name.Trim = String.Empty Then
                    Throw New Exception("El Nombre de los procedimientos no pueden estar vacío")
                End If
            End With
            '----------------------------------------------------------------------------------------------------------------------------------
            Dim strSQL As String = p(116)
            ' The p(116) template receives the name with single quotes doubled, then the table
            ' name. The insert is rejected with p(152) only when the scalar is exactly 1. Any
            ' other value, including 0, lets validation return True.
            Dim intCount As Integer
            'Verifique si esta llave está en uso
            intCount = SqlHelper.ExecuteScalar(String.Format(strSQL, ProceduresInfo.Name.Replace("'", "''"), Me.mstrTableName), ConnectionString)
            'Validando si el procedimiento ya existe.
            If intCount = 1 Then
                Throw New Exception(p(152))
            End If
            '
            Return True
        End Function

        ''' <summary>
        ''' Updates an stored procedure in the database.
        ''' </summary>
        ''' <param name="ProcedureInfo">The object to be updated.</param>
        Public Function UpdateBaseStoredProcedure(ProcedureInfo As CLS_ProceduresDbInfo) As Boolean
            ' This method reads parameter rows for the procedure's Id from the table resolved for
            ' p(101), builds a comma-separated parameter list, and checks whether the procedure
            ' already exists to choose the header form. It then assembles one script and executes
            ' it.
            Dim strHeaderTable As String = Functions.GetHeaderTableName(p(101))
            ' The query is p(22), the resolved table name and p(81) concatenated, then formatted
            ' with ProcedureInfo.Id.
            Dim dtValues As DataTable = SqlHelper.ExecuteDatatable(String.Format(p(22) + strHeaderTable + p(81), ProcedureInfo.Id), ConnectionString)
            Dim strValues As New StringBuilder
            If Not dtValues Is Nothing Then
                If dtValues.Rows.Count > 0 Then
                    For Each drow As DataRow In dtValues.Rows
                        ' Rows whose p(133) column is blank are skipped. The rest are dispatched
                        ' on its trimmed, upper-cased value to one of four format templates. A
                        ' value matching none of the four cases adds nothing.
                        If drow(p(133)).ToString.Trim = String.Empty Then
                            Continue For
                        End If
                        '
                        Select Case drow(p(133)).ToString.Trim.ToUpper
                            Case p(86)
                                ' All four branches pass the same three arguments. The first is a
                                ' comma only if something has already been appended, so for three
                                ' qualifying rows the entries come out as entry, then ",entry",
                                ' then ",entry". The second is the trimmed Name column. The third
                                ' is empty when the p(56) column equals p(107) case-insensitively,
                                ' and p(105) otherwise.
                                strValues.AppendFormat(p(108), IIf(strValues.ToString.Trim <> String.Empty, ",", String.Empty), drow("Name").ToString.Trim, IIf(String.Compare(drow(p(56)).ToString, p(107), True) = 0, String.Empty, p(105)))
                            Case p(85)
                                strValues.AppendFormat(p(34), IIf(strValues.ToString.Trim <> String.Empty, ",", String.Empty), drow("Name").ToString.Trim, IIf(String.Compare(drow(p(56)).ToString, p(107), True) = 0, String.Empty, p(105)))
                            Case p(12)
                                strValues.AppendFormat(p(73), IIf(strValues.ToString.Trim <> String.Empty, ",", String.Empty), drow("Name").ToString.Trim, IIf(String.Compare(drow(p(56)).ToString, p(107), True) = 0, String.Empty, p(105)))
                            Case p(29)
                                strValues.AppendFormat(p(74), IIf(strValues.ToString.Trim <> String.Empty, ",", String.Empty), drow("Name").ToString.Trim, IIf(String.Compare(drow(p(56)).ToString, p(107), True) = 0, String.Empty, p(105)))
                        End Select
                    Next
                End If
            End If
            '
            'Validating if procedure exists
            Dim amount As Integer = SqlHelper.ExecuteScalar(p(50) + ProcedureInfo.Name.Trim.ToUpper.Replace("'", "''") + p(67), ConnectionString)
            '
            Dim action As String = String.Empty
            ' The existence check concatenates p(50), the trimmed, upper-cased name with quotes
            ' doubled, and p(67). Only a scalar of exactly 1 selects the p(28) header; any other
            ' value selects p(57). Both are formatted with p(100) and the upper-cased name.
            If amount = 1 Then
                action = String.Format(p(28), p(100), ProcedureInfo.Name.Trim.ToUpper)
            Else
                action = String.Format(p(57), p(100), ProcedureInfo.Name.Trim.ToUpper)
            End If
            ' The order of the script parts is fixed: p(68), a line formatted from p(103) with the
            ' current time, p(23), p(88), the chosen header, the parameter list, p(89), p(90), the
            ' body, and finally p(24).
            Dim Script As New StringBuilder(p(68))
            Script.AppendLine()
            Script.AppendLine(String.Format(p(103), Now))
            Script.AppendLine(p(23))
            Script.AppendLine(p(88))
            Script.AppendLine(action)
            ' The parameter list is appended only when at least one row produced an entry, so a
            ' procedure without parameters gets no blank line there.
            If strValues.ToString.Trim <> String.Empty Then
                Script.AppendLine(strValues.ToString)
            End If
            Script.AppendLine(p(89))
            Script.AppendLine(p(90))
            ' The procedure body from ProcedureInfo.StoredProcedure is inserted exactly as stored,
            ' with no escaping or trimming.
            Script.Append(ProcedureInfo.StoredProcedure)
            Script.AppendLine()
            Script.AppendLine(p(24))
            'Creating all stored procedures:
            If Not SqlHelper.CHKConnections Is Nothing Then
                ' When SqlHelper.CHKConnections is set, the whole script goes through
                ' SqlHelper.ExecuteNonQuery. Otherwise it runs on its own connection inside a
                ' ReadCommitted transaction.
                SqlHelper.ExecuteNonQuery(Script.ToString, ConnectionString)
            Else
                Using sqlCon As New SqlConnection(ConnectionString)
                    sqlCon.Open()
                    Dim sqlTran As SqlTransaction = sqlCon.BeginTransaction(IsolationLevel.ReadCommitted)
                    ' blnExecuted becomes True only after ExecuteNonQuery returns. The Finally
                    ' block therefore commits on success and rolls back when the command threw,
                    ' and with no Catch the exception still reaches the caller.
                    Dim blnExecuted As Boolean = False
                    Try
                        Using sqlCmd As New SqlCommand(Script.ToString, sqlCon, sqlTran)
                            sqlCmd.ExecuteNonQuery()
                        End Using
                        blnExecuted = True
                    Finally
                        If blnExecuted Then
                            sqlTran.Commit()
                        Else
                            sqlTran.Rollback()
                        End If
                        '
                        If Not sqlCon Is Nothing Then
                            sqlCon.Close()
                        End If
                    End Try
                End Using
            End If
            ' The method returns True whenever it reaches the end. Failures surface only as
            ' exceptions, never as False.
            Return True
        End Function

        ''' <summary>
        ''' Obtiene  el script para la generación de la tabla
        ''' </summary>
        ''' <returns>Retorna la definición de la tabla </returns>
        Public Shared Function UpdateTableShema() As String
            ' This is Shared, so it resolves the table name itself instead of using an instance
            ' field. It returns the p(02) and p(11) texts formatted with that name, one per line.
            ' An empty name or any exception makes it return Nothing, because the Catch swallows
            ' every error.
            Try
                Dim objsqlString As New StringBuilder
                Dim strTableName As String = Functions.GetHeaderTableName(BookName)
                If Not String.IsNullOrEmpty(strTableName) Then
                    objsqlString.AppendLine(String.Format(p(02), strTableName))
                    objsqlString.AppendLine(String.Format(p(11), strTableName))
                    '
                    Return objsqlString.ToString
                End If
            Catch
                'Maneja cualquier error en la creacion del script
            End Try
            Return Nothing
        End Function
        '
        ''' <summary>
        ''' Creates a objProceduresInfo object based on the given name.
        ''' </summary>
        ''' <param name="Code">The name of objProceduresInfo object to be returned</param>
        ''' <returns>The objProceduresInfo object if the object exists; Nothing if the object doesn't exists</returns>
        Public Function GetEntityObjectsByName(Code As String) As CLS_ProceduresDbInfo
            ' Despite its name, the Code parameter is matched against the Name column.
            Dim objMaestra As CLS_MAESTRA
            Dim objProceduresTable As DataTable
            Dim objProceduresInfo As CLS_ProceduresDbInfo = Nothing
            '
            Try
                '
                If Not String.IsNullOrEmpty(Me.mstrTableName) Then
                    ' The table name is resolved again through CLS_MAESTRA, using this instance's
                    ' connection string. The result overwrites mstrTableName, so later calls on
                    ' the same instance use this value instead of the one set in the constructor.
                    objMaestra = New CLS_MAESTRA()
                    objMaestra.ConnectionString = ConnectionString
                    '
                    mstrTableName = objMaestra.GetHeaderTableName(BookName)
                    '
                    objProceduresTable = SqlHelper.ExecuteDatatable(String.Format(p(48), Me.mstrTableName, "Name", Funciones.sqlEscape(Code)), ConnectionString)
                    ' The query uses the same p(48) template as the Code lookup, but with "Name"
                    ' as the column argument. Only the first row is mapped, and no match returns
                    ' Nothing.
                    If Not objProceduresTable Is Nothing Then
                        If objProceduresTable.Rows.Count > 0 Then
                            objProceduresInfo = GetEntityObjects(objProceduresTable.Rows(0))
                        End If
                    End If
                Else
                    Throw New Exception(String.Format(p(70), Me.mstrTableName))
                End If
                '
            Catch ex As Exception
                Dim strError As String = String.Format(p(18), ex.Message)
                Console.WriteLine(strError)
                Throw New Exception(strError)
            End Try
            '
            Return objProceduresInfo
        End Function
    End Class
End Namespace
