' Maps one row of the Sess_WorkSpace table to an object and back: the Id constructor reads a row
' through Load, Insert and Update send the SQL text built by GetInsertScript and GetUpdateScript,
' and the shared FindBy returns the rows that match the non-default properties of a sample object.
' Chain and SqlStatement are each stored across three 2000-character columns, split on write and
' joined again on read. Every statement is a plain string, with string values passed through
' sqlEscape and run against the system connection string. Each failure is written to the console
' and rethrown as a new Exception that carries only a prefixed message.
#Region "Imports"
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess
#End Region

Namespace eBOOK.DataLayer

    Public Class CLS_SessWorkSpace

#Region "Public Properties"

        ''' <summary>
        ''' Key of the row: Load sets it, Update uses it in its WHERE clause, and Insert leaves it
        ''' for the database to assign.
        ''' </summary>
        Public Property Id As Integer
        Public Property WsReport_Id As Integer
        ''' <summary>
        ''' The string properties start as String.Empty and the integers as 0, and FindBy treats
        ''' those defaults as "no criterion".
        ''' </summary>
        Public Property User_Ini As String = String.Empty
        ''' <summary>
        ''' Persisted as Chain_1, Chain_2 and Chain_3, so only the first 6000 characters survive a
        ''' save.
        ''' </summary>
        Public Property Chain As String = String.Empty
        ''' <summary>
        ''' Stored the same way as Chain, in sqlsts_1 to sqlsts_3, with the same 6000-character
        ''' limit.
        ''' </summary>
        Public Property SqlStatement As String = String.Empty
        Public Property Actual_Prompts As String = String.Empty
        Public Property Filter_Selection As String = String.Empty
        Public Property Aditional_Info1 As String = String.Empty
        Public Property Aditional_Info2 As String = String.Empty
        Public Property Aditional_Info3 As String = String.Empty
#End Region

#Region "Constructors"
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Loads the row with this Id while constructing, so a missing row makes the constructor
        ''' throw.
        ''' </summary>
        Public Sub New(Id As Integer)
            Me.New()
            Load(Id)
        End Sub
#End Region

#Region "Private Methods"
        Private Sub Load(ByVal Id As Integer)
            Dim dt As DataTable
            Dim dr As DataRow
            Try
                ' The Id is formatted straight into the SQL text, and only the first returned row
                ' is read.
                dt = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("Select * from Sess_WorkSpace Where Id = {0}", Id), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    dr = dt.Rows(0)
                    With Me
                        .Actual_Prompts = dr("Actual_Prompts").ToString.Trim
                        .Aditional_Info1 = dr("Aditional_Info1").ToString.Trim
                        .Aditional_Info2 = dr("Aditional_Info2").ToString.Trim
                        .Aditional_Info3 = dr("Aditional_Info3").ToString.Trim
                        ' The slices are joined before trimming, so spaces that fell at a
                        ' 2000-character split point are kept.
                        .Chain = (dr("Chain_1").ToString & dr("Chain_2").ToString & dr("Chain_3").ToString).Trim
                        .Filter_Selection = dr("Filter_Selection").ToString.Trim
                        ' A null Id or WsReport_Id leaves that property at its default of 0
                        ' instead of failing the assignment.
                        If Not IsDBNull(dr("Id")) Then .Id = dr("Id")
                        .SqlStatement = (dr("sqlsts_1").ToString & dr("sqlsts_2").ToString & dr("sqlsts_3").ToString).Trim
                        .User_Ini = dr("User_Ini").ToString.Trim
                        If Not IsDBNull(dr("WsReport_Id")) Then Me.WsReport_Id = dr("WsReport_Id")
                    End With
                Else
                    ' After the catch below wraps it, this empty message comes out as just "Error
                    ' on Load:".
                    Throw New Exception("")
                End If
            Catch ex As Exception
                Dim msg As String = "Error on Load:" & ex.Message
                Console.WriteLine(msg)
                ' Only the message text goes into the new exception, so the original exception
                ' type and stack trace are not attached.
                Throw New Exception(msg)
            End Try
        End Sub

#End Region

#Region "Functions"
        Public Function GetInsertScript() As String
            Dim Result As String
            Try
                ' Values are trimmed before slicing. A 4500-character Chain gives 2000 characters
                ' in Chain_1, 2000 in Chain_2 and 500 in Chain_3. Mid past the end returns an
                ' empty string, so a short value leaves the later slices as ''. Id is not listed,
                ' and WsReport_Id goes in unquoted as a number.
                Result = "INSERT INTO Sess_WorkSpace (" & _
                         "WsReport_Id,User_Ini,Chain_1," & _
                         "Chain_2,Chain_3,sqlsts_1,sqlsts_2," & _
                         "sqlsts_3,Actual_Prompts,Filter_Selection,Aditional_Info1," & _
                         "Aditional_Info2,Aditional_Info3) " & _
                         "VALUES (" & WsReport_Id & ",'" & LORVAVEX.PROCNASA.Funciones.sqlEscape(User_Ini.Trim) & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(Chain.Trim, 1, 2000)) & "','" & _
                         LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(Chain.Trim, 2001, 2000)) & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(Chain.Trim, 4001, 2000)) & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(SqlStatement.Trim, 1, 2000)) & "','" & _
                         LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(SqlStatement.Trim, 2001, 2000)) & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(SqlStatement.Trim, 4001, 2000)) & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Actual_Prompts.Trim) & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Filter_Selection.Trim) & "','" & _
                         LORVAVEX.PROCNASA.Funciones.sqlEscape(Aditional_Info1.Trim) & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Aditional_Info2.Trim) & "','" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Aditional_Info3.Trim) & "')"
            Catch ex As Exception
                Dim msg As String = "Error in Create:" & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return Result
        End Function

        Public Function Insert() As Integer
            Dim Result As Integer
            Try
                ' The trailing Select @@IDENTITY makes the scalar result the identity generated by
                ' this insert. This object's Id is not changed, so a caller that later calls
                ' Update must first assign the returned value to Id.
                Result = SQL.SQLDisconectedSchema.ExecuteScalar(GetInsertScript() & ";Select @@IDENTITY", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msg As String = "Error in Create:" & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try

            Return Result
        End Function

        Public Function GetUpdateScript() As String
            Dim Result As String
            Try
                ' Unlike GetInsertScript, this does not trim values, so leading spaces count
                ' toward the 2000-character split points and are stored.
                Result = "UPDATE Sess_WorkSpace " & _
                         "SET WsReport_Id = " & WsReport_Id & "," & _
                         "User_Ini = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(User_Ini) & "'," & _
                         "Chain_1 = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(Chain, 1, 2000)) & "'," & _
                         "Chain_2 = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(Chain, 2001, 2000)) & "'," & _
                         "Chain_3 = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(Chain, 4001, 2000)) & "'," & _
                         "sqlsts_1 = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(SqlStatement, 1, 2000)) & "'," & _
                         "sqlsts_2 = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(SqlStatement, 2001, 2000)) & "'," & _
                         "sqlsts_3 = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Mid(SqlStatement, 4001, 2000)) & "'," & _
                         "Actual_Prompts = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Actual_Prompts) & "'," & _
                         "Filter_Selection = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Filter_Selection) & "'," & _
                         "Aditional_Info1 = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Aditional_Info1) & "'," & _
                         "Aditional_Info2 = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Aditional_Info2) & "'," & _
                         "Aditional_Info3 = '" & LORVAVEX.PROCNASA.Funciones.sqlEscape(Aditional_Info3) & "' " & _
                         "WHERE Id = " & Id & ""
            Catch ex As Exception
                Dim msg As String = "Error in Create:" & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return Result
        End Function

        Public Function Update() As Integer
            Dim Result As Integer
            Try
                ' Because @@ROWCOUNT follows the UPDATE, the result is the number of rows changed:
                ' 1 for an existing Id, and 0 when no row has that Id, such as an unsaved object
                ' whose Id is still 0.
                Result = SQL.SQLDisconectedSchema.ExecuteScalar(GetUpdateScript() & " SELECT @@ROWCOUNT", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Catch ex As Exception
                Dim msg As String = "Error in Create:" & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return Result
        End Function

#End Region

#Region "Shared Functions"
        ''' <summary>
        ''' Works as a query by example: each property that differs from a fresh instance becomes an
        ''' equality test, and the tests are joined with AND. Chain and SqlStatement are never used
        ''' as criteria.
        ''' </summary>
        Public Shared Function FindBy(ByVal Session As CLS_SessWorkSpace) As List(Of CLS_SessWorkSpace)
            Dim List As List(Of CLS_SessWorkSpace) = Nothing
            Dim lstSqlStatements As List(Of CLS_SessWorkSpace)
            Dim SesToFind As CLS_SessWorkSpace
            Dim sqlWhere As Text.StringBuilder
            Dim dt As DataTable
            Try
                If Session IsNot Nothing Then
                    SesToFind = New CLS_SessWorkSpace
                    sqlWhere = New Text.StringBuilder()
                    With Session
                        ' The comparison ignores case and surrounding spaces, but the untrimmed
                        ' value is what goes into the SQL, so matching is left to the database's
                        ' own comparison.
                        If .Actual_Prompts.Trim.ToUpper <> SesToFind.Actual_Prompts.Trim.ToUpper Then
                            If sqlWhere.ToString.Trim <> String.Empty Then sqlWhere.Append(" AND ")
                            sqlWhere.AppendFormat(" Actual_Prompts='{0}' ", LORVAVEX.PROCNASA.Funciones.sqlEscape(.Actual_Prompts))
                        End If
                        If .Aditional_Info1.Trim.ToUpper <> SesToFind.Aditional_Info1.Trim.ToUpper Then
                            If sqlWhere.ToString.Trim <> String.Empty Then sqlWhere.Append(" AND ")
                            sqlWhere.AppendFormat(" Aditional_Info1='{0}' ", LORVAVEX.PROCNASA.Funciones.sqlEscape(.Aditional_Info1))
                        End If
                        If .Aditional_Info2.Trim.ToUpper <> SesToFind.Aditional_Info2.Trim.ToUpper Then
                            If sqlWhere.ToString.Trim <> String.Empty Then sqlWhere.Append(" AND ")
                            sqlWhere.AppendFormat(" Aditional_Info2='{0}' ", LORVAVEX.PROCNASA.Funciones.sqlEscape(.Aditional_Info2))
                        End If
                        If .Aditional_Info3.Trim.ToUpper <> SesToFind.Aditional_Info3.Trim.ToUpper Then
                            If sqlWhere.ToString.Trim <> String.Empty Then sqlWhere.Append(" AND ")
                            sqlWhere.AppendFormat(" Aditional_Info3='{0}' ", LORVAVEX.PROCNASA.Funciones.sqlEscape(.Aditional_Info3))
                        End If
                        If .Filter_Selection.Trim.ToUpper <> SesToFind.Filter_Selection.Trim.ToUpper Then
                            If sqlWhere.ToString.Trim <> String.Empty Then sqlWhere.Append(" AND ")
                            sqlWhere.AppendFormat(" Filter_Selection='{0}' ", LORVAVEX.PROCNASA.Funciones.sqlEscape(.Filter_Selection))
                        End If
                        If .Id <> SesToFind.Id Then
                            If sqlWhere.ToString.Trim <> String.Empty Then sqlWhere.Append(" AND ")
                            sqlWhere.AppendFormat(" Id={0} ", .Id)
                        End If
                        If .User_Ini.Trim.ToUpper <> SesToFind.User_Ini.Trim.ToUpper Then
                            If sqlWhere.ToString.Trim <> String.Empty Then sqlWhere.Append(" AND ")
                            sqlWhere.AppendFormat(" User_Ini='{0}' ", LORVAVEX.PROCNASA.Funciones.sqlEscape(.User_Ini))
                        End If
                        If .WsReport_Id <> SesToFind.WsReport_Id Then
                            If sqlWhere.ToString.Trim <> String.Empty Then sqlWhere.Append(" AND ")
                            sqlWhere.AppendFormat(" WsReport_Id={0} ", .WsReport_Id)
                        End If
                    End With
                    ' For a sample with User_Ini "abc" and WsReport_Id 5, the User_Ini test is
                    ' appended first, then " AND ", then the WsReport_Id test. After the outer
                    ' Trim the clause reads "User_Ini='abc'  AND  WsReport_Id=5".
                    dt = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM Sess_WorkSpace Where {0}", sqlWhere.ToString.Trim), PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            lstSqlStatements = New List(Of CLS_SessWorkSpace)
                            For Each dr As DataRow In dt.Rows
                                If Not IsDBNull(dr("Id")) Then
                                    ' Each match is reloaded by Id through the constructor, which
                                    ' costs one extra query per row. Rows whose Id is null are
                                    ' skipped.
                                    lstSqlStatements.Add(New CLS_SessWorkSpace(dr("Id")))
                                End If
                            Next
                            Return lstSqlStatements
                        End If
                    End If
                Else
                    ' The catch below wraps this as "Error in Find Object:Parameter empty.".
                    Throw New Exception("Parameter empty.")
                End If
            Catch ex As Exception
                Dim msg As String = "Error in Find Object:" & ex.Message
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try

            ' Reached when no rows matched or no table came back, so the caller gets Nothing
            ' rather than an empty list.
            Return List
        End Function

#End Region

    End Class

End Namespace
