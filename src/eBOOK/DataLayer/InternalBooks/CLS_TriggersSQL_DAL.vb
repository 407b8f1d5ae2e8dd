Option Strict On
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.[GLOBAL]
Imports System.Data.SqlClient

Namespace eBook.DataLayer.InternalBooks
''' <summary>
''' Data access for trigger definitions, each stored as a row in the table that
''' Functions.GetHeaderTableName resolves for BookName. Every method is Shared. Failures are
''' rethrown as a new Exception that carries only the original message, except in
''' UpdateFieldTriggerScript.
''' </summary>
Public Class CLS_TriggersSQL_DAL

#Region "Methods"
    ''' <summary>
    ''' Book key passed to Functions.GetHeaderTableName, InsertinBook and UpdateinBook to find the
    ''' physical table. UpdateSQLBDD_Trigger resolves a second table from the record's own
    ''' BookNameTrigger instead.
    ''' </summary>
    Public Const BookName As String = "iTriggersSQL"
    Public Shared Function GetSimpleTableHelp() As DataTable

        ' Each method looks the table name up again on every call; nothing is cached between
        ' calls.
        Dim TableName As String
        Dim Simple_Table As DataTable = Nothing
        Try

            'Get TableName
            TableName = Functions.GetHeaderTableName(BookName)

            ' An unresolved table name does not throw here: the method simply returns Nothing,
            ' unlike the lookup and delete methods.
            If Not String.IsNullOrEmpty(TableName) Then
                Simple_Table = SqlHelper.ExecuteDatatable(String.Format("Select ID,Name,Description,Code from {0} ", TableName), CONFIG.CONN_STRING_BOOK)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Simple_Table
    End Function
    ''' <summary>
    ''' Maps one row into a CLS_TriggersSQL_Info. All nine columns must exist in the row, because a
    ''' missing column throws and surfaces as the wrapped exception. A DBNull value leaves that
    ''' property at its default. Returns Nothing for a Nothing row.
    ''' </summary>
    Public Shared Function GetEntityObjects(Row As DataRow) As CLS_TriggersSQL_Info
        Dim TriggersSQL_Info As CLS_TriggersSQL_Info = Nothing
        Try
            If Row IsNot Nothing Then
                Dim NewTriggersSQL_Info = New CLS_TriggersSQL_Info()

                With NewTriggersSQL_Info
                    If Not IsDBNull(Row!ID) Then .Id = CInt(Row!ID)
                    If Not IsDBNull(Row!Name) Then .Name = CStr(Row!Name)
                    If Not IsDBNull(Row!Description) Then .Description = CStr(Row!Description)
                    If Not IsDBNull(Row!Code) Then .Code = CStr(Row!Code)
                    If Not IsDBNull(Row!TriggerScript) Then .TriggerScript = CStr(Row!TriggerScript)
                    If Not IsDBNull(Row!BookNameTrigger) Then .BookNameTrigger = CStr(Row!BookNameTrigger)
                    ' The three event flags are read as integers. UpdateSQLBDD_Trigger only
                    ' enables an event when its flag equals exactly 1.
                    If Not IsDBNull(Row!IsTriggerInserted) Then .IsTriggerInserted = CInt(Row!IsTriggerInserted)
                    If Not IsDBNull(Row!IsTriggerUpdated) Then .IsTriggerUpdated = CInt(Row!IsTriggerUpdated)
                    If Not IsDBNull(Row!IsTriggerDeleted) Then .IsTriggerDeleted = CInt(Row!IsTriggerDeleted)
                End With

                TriggersSQL_Info = NewTriggersSQL_Info
            End If

        Catch ex As Exception
            Dim msgerr = String.Format("Al consultar Infomacion {0}", ex.Message)
            Console.WriteLine(msgerr)
            Throw New Exception(msgerr)
        End Try
        Return TriggersSQL_Info
    End Function
    ''' <summary>
    ''' Retorna Información de la Tabla Triggers segun Código
    ''' </summary>
    ''' <param name="Code"></param>
    ''' <returns></returns>
    Public Shared Function GetEntityObjectsByCode(Code As String) As CLS_TriggersSQL_Info
        Dim TriggersSQL_Info As CLS_TriggersSQL_Info = Nothing
        Try
            Dim TableName = Functions.GetHeaderTableName(BookName)
            ' An empty or Nothing code returns Nothing without querying. The table name is still
            ' resolved before this check.
            If Not String.IsNullOrEmpty(Code) Then
                If Not String.IsNullOrEmpty(TableName) Then
                    ' Single quotes in the code are doubled to keep the literal intact, so O'Neil
                    ' becomes O''Neil. When several rows share a code, only the first returned row
                    ' is mapped.
                    Dim dt = SqlHelper.ExecuteDatatable(String.Format("Select * from {0} where {1} ='{2}'", TableName, "Code", Code.Replace("'", "''")), CONFIG.CONN_STRING_BOOK)

                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        TriggersSQL_Info = GetEntityObjects(dt.Rows(0))
                    End If
                Else
                    Throw New Exception($"No se ha Encontrado el TableName para el bookName - {BookName}")
                End If
            End If

        Catch ex As Exception
            Dim msgerr = String.Format("Al consultar Infomacion {0}", ex.Message)
            Console.WriteLine(msgerr)
            Throw New Exception(msgerr)
        End Try
        Return TriggersSQL_Info
    End Function
    ''' <summary>
    ''' Overload keyed by ID. It uses SELECT * so the row carries every column that the DataRow
    ''' overload reads.
    ''' </summary>
    Public Shared Function GetEntityObjects(Id As Integer) As CLS_TriggersSQL_Info
        Dim TriggersSQLInfo As CLS_TriggersSQL_Info = Nothing
        Try
            Dim TableName = Functions.GetHeaderTableName(BookName)
            ' An Id of zero or below returns Nothing and issues no query.
            If Id > 0 Then
                If Not String.IsNullOrEmpty(TableName) Then
                    Dim dt = SqlHelper.ExecuteDatatable($"Select * from {TableName} where ID ={Id}", CONFIG.CONN_STRING_BOOK)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        TriggersSQLInfo = GetEntityObjects(dt.Rows(0))
                    End If
                Else
                    Throw New Exception($"No se ha Encontrado el TableName para el bookName - {BookName}")
                End If
            End If

        Catch ex As Exception
            Dim msgerr = String.Format("Al consultar Infomacion {0}", ex.Message)
            Console.WriteLine(msgerr)
            Throw New Exception(msgerr)
        End Try
        Return TriggersSQLInfo
    End Function



    ''' <summary>
    ''' Lists the database's triggers owned by the dbo user, taken from the sysobjects catalog, as
    ''' an ID/name table. The resolved table name only gates whether the query runs; it does not
    ''' appear in the query.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable_TriggersBDDSQL() As DataTable

        Dim Simple_Table As DataTable = Nothing
        Try

            'Get TableName
            Dim TableName = Functions.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(TableName) Then
                Simple_Table = SqlHelper.ExecuteDatatable("Select sysobjects.id , sysobjects.name 
                                                            from sysobjects inner Join
                                                            
                                                            sysusers on sysobjects.uid = sysusers.uid
                                                             where sysobjects.type = 'TR' and sysusers.name = 'dbo'", CONFIG.CONN_STRING_BOOK)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Simple_Table
    End Function


    ''' <summary>
    ''' Builds one field/value entry per column and lets Functions.InsertinBook write the row. Id is
    ''' not sent. A Nothing argument fails inside the With block and is rethrown wrapped.
    ''' </summary>
    Public Shared Function Insert(TriggersSQLInfo As CLS_TriggersSQL_Info) As Integer
        Dim Result As Integer
        Try

            Dim Expressions = New List(Of CLS_FieldValues)

            Dim varTriggersSQLInfo = TriggersSQLInfo
            With varTriggersSQLInfo

                Expressions.Add(New CLS_FieldValues("Name", .Name, ModEnums.FieldType.Texto))
                Expressions.Add(New CLS_FieldValues("Description", .Description, ModEnums.FieldType.Texto))
                Expressions.Add(New CLS_FieldValues("Code", .Code, ModEnums.FieldType.Texto))
                Expressions.Add(New CLS_FieldValues("TriggerScript", .TriggerScript, ModEnums.FieldType.Texto))
                Expressions.Add(New CLS_FieldValues("BookNameTrigger", .BookNameTrigger, ModEnums.FieldType.Texto))
                ' The numeric flags go in as their string form, for example 1 becomes "1", tagged
                ' Numero so the helper treats them as numbers.
                Expressions.Add(New CLS_FieldValues("IsTriggerInserted", CStr(.IsTriggerInserted), ModEnums.FieldType.Numero))
                Expressions.Add(New CLS_FieldValues("IsTriggerUpdated", CStr(.IsTriggerUpdated), ModEnums.FieldType.Numero))
                Expressions.Add(New CLS_FieldValues("IsTriggerDeleted", CStr(.IsTriggerDeleted), ModEnums.FieldType.Numero))
            End With

            Result = Functions.InsertinBook(BookName, Expressions, Nothing)

        Catch ex As Exception
            Dim msgErr As String = String.Format("Al consultar Infomacion {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Sends the same eight fields as Insert, with the row addressed by the record's Id. A Nothing
    ''' argument skips the call and returns 0.
    ''' </summary>
    Public Shared Function Update(TriggersSQLInfo As CLS_TriggersSQL_Info) As Integer
        Dim Result As Integer
        Try
            If TriggersSQLInfo IsNot Nothing Then
                Dim Expressions = New List(Of CLS_FieldValues)

                Dim varTriggersSQLInfo = TriggersSQLInfo
                With varTriggersSQLInfo

                    Expressions.Add(New CLS_FieldValues("Name", .Name, ModEnums.FieldType.Texto))
                    Expressions.Add(New CLS_FieldValues("Description", .Description, ModEnums.FieldType.Texto))
                    Expressions.Add(New CLS_FieldValues("Code", .Code, ModEnums.FieldType.Texto))
                    Expressions.Add(New CLS_FieldValues("TriggerScript", .TriggerScript, ModEnums.FieldType.Texto))
                    Expressions.Add(New CLS_FieldValues("BookNameTrigger", .BookNameTrigger, ModEnums.FieldType.Texto))
                    Expressions.Add(New CLS_FieldValues("IsTriggerInserted", CStr(.IsTriggerInserted), ModEnums.FieldType.Numero))
                    Expressions.Add(New CLS_FieldValues("IsTriggerUpdated", CStr(.IsTriggerUpdated), ModEnums.FieldType.Numero))
                    Expressions.Add(New CLS_FieldValues("IsTriggerDeleted", CStr(.IsTriggerDeleted), ModEnums.FieldType.Numero))

                End With

                Result = Functions.UpdateinBook(BookName, Expressions, Nothing, TriggersSQLInfo.Id)

            End If

        Catch ex As Exception
            Dim msgErr As String = String.Format("Al consultar Infomacion {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
        Return Result
    End Function

    Public Shared Function Delete(Id As Integer) As Integer
        Dim Result As Integer
        Try

            Dim TableName = Functions.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(TableName) Then
                Dim r = SqlHelper.ExecuteScalar($"Delete  {TableName} where Id={Id}; SELECT @@ROWCOUNT", CONFIG.CONN_STRING_BOOK)
                Result = CInt(r)
            Else
                Throw New Exception($"No se ha Encontrado el TableName para el bookName - {BookName}")
            End If
        Catch ex As Exception

            Dim msgErr As String = String.Format("Al consultar Infomacion {0}", ex.Message)
            Console.WriteLine(msgErr)
            Throw New Exception(msgErr)
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Rebuilds a database trigger from a stored definition. It checks whether a trigger with that
    ''' name exists, wraps the stored TriggerScript in a CREATE TRIGGER header and body, then runs
    ''' any DROP and the CREATE on one connection inside one transaction.
    ''' </summary>
    Public Shared Function UpdateSQLBDD_Trigger(TriggersSQLInfo As CLS_TriggersSQL_Info) As Boolean
        Try

            ' Looks up the table that the trigger is attached to by using the record's
            ' BookNameTrigger as the book key.
            Dim TableNameBDD_Trigger = Functions.GetHeaderTableName(TriggersSQLInfo.BookNameTrigger)

            Dim sql As Text.StringBuilder
            Dim cadena2 As String = String.Empty


            ' Loads every trigger in the catalog and filters it in memory with DataTable.Select.
            ' By default that filter compares names without regard to case. Select returns an
            ' empty array rather than Nothing when nothing matches.
            Dim Datos As DataRow() = SqlHelper.ExecuteDatatable("Select * from SysObjects Where xtype='TR'", CONFIG.CONN_STRING_BOOK).Select($" name = '{TriggersSQLInfo.Name}' ")

            If Datos IsNot Nothing Then
                If Datos.Length > 0 Then
                    ' cadena2 holds either a DROP statement or a comment line. Code further on
                    ' tells the two apart by testing whether the text starts with "DROP".
                    cadena2 = $"DROP TRIGGER [{TriggersSQLInfo.Name.Trim.ToUpper}]"
                Else
                    cadena2 = $"-- Nuevo trigger {TriggersSQLInfo.Name.Trim.ToUpper}"
                End If
            Else

                cadena2 = $"-- Nuevo trigger {TriggersSQLInfo.Name.Trim.ToUpper}"

            End If

            sql = New Text.StringBuilder("-- Trigger de libro")
            sql.AppendLine()
            sql.AppendLine($"--    Execute On: {Now}    ")
            sql.AppendLine("")
            sql.AppendLine("    ")
            ' CREATE TRIGGER must open its batch: a DROP runs first, in the same transaction.
            If Not cadena2.StartsWith("DROP") Then sql.AppendLine(cadena2)
            ' The trigger name is trimmed and upper-cased, so "trgStock " is created as
            ' [TRGSTOCK].
            sql.AppendLine($"CREATE TRIGGER [{TriggersSQLInfo.Name.Trim.ToUpper}] ON {TableNameBDD_Trigger}")
            Dim cadena3 As String = String.Empty


            Dim havdata As Boolean = False

            ' The event list is joined with " , ". With inserted=1, updated=0 and deleted=1, the
            ' clause reads "AFTER INSERT , DELETE".
            If TriggersSQLInfo.IsTriggerInserted = 1 Then
                cadena3 += "INSERT"
                havdata = True
            End If

            If TriggersSQLInfo.IsTriggerUpdated = 1 Then

                If havdata Then
                    cadena3 += " , "
                End If

                cadena3 += "UPDATE"
                havdata = True
            End If
            If TriggersSQLInfo.IsTriggerDeleted = 1 Then

                If havdata Then
                    cadena3 += " , "
                End If

                cadena3 += "DELETE"
                havdata = True

            End If

            sql.AppendLine($"AFTER {cadena3}")
            sql.AppendLine("AS")
            ' The wrapper emits SET NOCOUNT ON itself, so the stored script supplies only the body
            ' statements.
            sql.AppendLine("BEGIN SET NOCOUNT ON ;")
            sql.Append(TriggersSQLInfo.TriggerScript)
            sql.AppendLine()
            sql.AppendLine("END")

            Using myconexion As New SqlConnection(CONFIG.CONN_STRING_BOOK)
                myconexion.Open()
                Dim mytrancs As SqlTransaction = myconexion.BeginTransaction(IsolationLevel.ReadCommitted)
                Dim recs As Integer = -1
                ' recs stays at -1 unless the CREATE statement completes. On that path, Finally
                ' rolls back the transaction, including the DROP, and the exception still reaches
                ' the outer Catch.
                Try
                    If cadena2.StartsWith("DROP") Then
                        Using dropCMD As New SqlCommand(cadena2, myconexion, mytrancs)
                            dropCMD.ExecuteNonQuery()
                        End Using
                    End If
                    Using myCMD As New SqlCommand(sql.ToString(), myconexion, mytrancs)
                        recs = myCMD.ExecuteNonQuery()
                        ' ExecuteNonQuery returns -1 for a DDL statement, so recs is forced to 1
                        ' to mark success for the commit check.
                        recs = 1
                    End Using
                Finally

                    If (recs >= 0) Then
                        mytrancs.Commit()
                    Else
                        mytrancs.Rollback()
                    End If

                    If myconexion IsNot Nothing Then
                        myconexion.Close()
                    End If

                End Try

            End Using
        Catch ex As Exception
            Dim msgerr = String.Format("Al consultar Infomacion {0}", ex.Message)
            Console.WriteLine(msgerr)
            Throw New Exception(msgerr)
        End Try

    End Function

    ''' <summary>
    ''' Strips the literal "SET NOCOUNT ON ;" from every stored script, because UpdateSQLBDD_Trigger
    ''' adds that statement in its own wrapper. The table name is written directly into the query
    ''' instead of being resolved through BookName.
    ''' </summary>
    Public Shared Function UpdateFieldTriggerScript() As Integer
        Try
            ' An UPDATE yields no scalar, so CInt of the Nothing result gives 0. The method
            ' returns 0 on success and on any exception alike.
            Dim r = CInt(SqlHelper.ExecuteScalar("UPDATE tSQLTriggers SET TriggerScript = REPLACE(TriggerScript,'SET NOCOUNT ON ;', '')", CONFIG.CONN_STRING_BOOK))
            Return r
        Catch ex As Exception
            Return 0
        End Try
    End Function
#End Region

End Class
End Namespace
