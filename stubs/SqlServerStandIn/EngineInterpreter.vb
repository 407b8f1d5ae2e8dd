' Stand-in for Microsoft SQL Server: runs the statements of a batch (variables, IF/WHILE/BEGIN...END,
' TRY...CATCH, RETURN, PRINT, RAISERROR, transactions, cursors, EXEC of stored procedures, dynamic
' SQL, user-defined functions) and hands the plain statements to the translator.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace SqlServerStandIn

    Friend Class ArgVal
        Public Name As String
        Public Value As Object = DBNull.Value
        Public IsOutput As Boolean
        Public IsDefault As Boolean
        Public OutVar As String
        Public WireType As TsqlType = TsqlType.NVarChar
    End Class

    Friend Class ParamDef
        Public Name As String
        Public Type As TypeSpec
        Public DefaultToks As List(Of Token)
        Public IsOutput As Boolean
    End Class

    ''' <summary>A stored procedure or function, parsed from its definition.</summary>
    Friend Class ModuleDef
        Public Params As New List(Of ParamDef)
        Public Body As List(Of Stmt)
        Public ReturnType As TypeSpec
        Public ReturnVar As String
        Public ReturnDefs As List(Of Token)
        Public InlineQuery As List(Of Token)
    End Class

    Partial Friend Class EngineSession
        Private Enum Flow
            Normal
            Break
            [Continue]
            [Return]
        End Enum

        Private Shared ReadOnly ModuleCache As New Dictionary(Of String, ModuleDef)

        Friend Sub RunList(list As List(Of Stmt))
            For Each s In list
                If Run(s) = Flow.Return Then Return
            Next
        End Sub

        Private Function RunBlock(list As List(Of Stmt)) As Flow
            For Each s In list
                Dim f = Run(s)
                If f <> Flow.Normal Then Return f
            Next
            Return Flow.Normal
        End Function

        Private Function Run(s As Stmt) As Flow
            Select Case s.Kind
                Case "BLOCK" : Return RunBlock(s.Items)
                Case "IF"
                    If EvalCond(s.Toks) Then Return Run(s.Body)
                    If s.ElseBody IsNot Nothing Then Return Run(s.ElseBody)
                    Return Flow.Normal
                Case "WHILE"
                    While EvalCond(s.Toks)
                        Dim f = Run(s.Body)
                        If f = Flow.Break Then Exit While
                        If f = Flow.Return Then Return f
                    End While
                    Return Flow.Normal
                Case "TRY"
                    Try
                        Return RunBlock(s.Items)
                    Catch ex As TsqlError
                        LastError = ex.Number
                        Dim saved = CurrentError
                        CurrentError = ex
                        Try
                            Return RunBlock(s.CatchItems)
                        Finally
                            CurrentError = saved
                        End Try
                    End Try
            End Select
            Try
                Return RunSql(s)
            Catch ex As Exception When Not TypeOf ex Is TsqlError AndAlso Not TypeOf ex Is OutOfMemoryException
                If Debug Then Console.Error.WriteLine(ex.ToString())
                Throw New TsqlError(50000, ex.Message)
            End Try
        End Function

        Private Function RunSql(s As Stmt) As Flow
            Dim t = s.Toks
            If t.Count = 0 Then Return Flow.Normal
            If t(0).Kind <> TK.Word Then Throw New TsqlError(102, "Incorrect syntax near '" & t(0).Text & "'.", 15)
            Dim rest = t.Skip(1).ToList()
            Select Case t(0).U
                Case "SELECT" : DoSelect(t)
                Case "WITH"
                    Dim verb = Translator.FindTop(t, 1, "SELECT", "INSERT", "UPDATE", "DELETE")
                    If verb >= 0 AndAlso t(verb).IsWord("SELECT") Then
                        DoSelect(t)
                    Else
                        Dim tr As New Translator(Me)
                        RowCount = Atomic(Function() Exec(tr.Expr(t), tr.Params))
                        If Not NoCount Then Output.Add(New RowCountResult With {.Count = RowCount})
                    End If
                Case "INSERT", "UPDATE", "DELETE" : DoDml(t)
                Case "DECLARE" : DoDeclare(rest)
                Case "SET" : DoSet(t)
                Case "PRINT" : Output.Add(New InfoMessage With {.Message = TextOf(Eval(rest))})
                Case "RAISERROR" : DoRaise(rest)
                Case "THROW"
                    If rest.Count = 0 Then
                        If CurrentError Is Nothing Then Throw New TsqlError(10704, "To rethrow an error, a THROW statement must be used inside a CATCH block.")
                        Throw CurrentError
                    End If
                    Dim a = Translator.SplitTop(rest).Select(Function(x) Eval(x)).ToList()
                    Throw New TsqlError(CInt(TextOf(a(0))), TextOf(a(1))) With {.State = CInt(TextOf(a(2)))}
                Case "RETURN"
                    If rest.Count > 0 Then
                        Dim v = Eval(rest)
                        Scope.ReturnObject = v
                        If Not NullOrDb(v) AndAlso Not Scope.IsFunction Then Scope.ReturnValue = CInt(CLng(ConvertTo(v, New TypeSpec("int"), -1, DateFormat)))
                    End If
                    Return Flow.Return
                Case "BREAK" : Return Flow.Break
                Case "CONTINUE" : Return Flow.Continue
                Case "BEGIN" : BeginTransaction()
                Case "COMMIT" : CommitTransaction()
                Case "ROLLBACK" : RollbackTransaction()
                ' These statements do nothing here: WAITFOR returns at once instead of waiting,
                ' SAVE TRANSACTION sets no savepoint, and GRANT, REVOKE and DENY change no
                ' permissions, unlike in SQL Server.
                Case "SAVE", "GRANT", "REVOKE", "DENY", "DBCC", "CHECKPOINT", "WAITFOR", "RECONFIGURE"
                Case "EXEC", "EXECUTE" : DoExec(t)
                Case "CREATE", "ALTER", "DROP", "TRUNCATE" : DoDdl(s)
                Case "USE" : Open(If(rest(0).Kind = TK.Var, TextOf(VarValue(rest(0).Text)), rest(0).Text))
                Case "BACKUP" : DoBackup(t)
                Case "RESTORE" : DoRestore(t)
                Case "OPEN", "FETCH", "CLOSE", "DEALLOCATE" : DoCursor(t)
                Case "MERGE" : Throw New TsqlError(50000, "The stand-in does not run MERGE statements.")
                Case Else : Throw New TsqlError(102, "Incorrect syntax near '" & t(0).Text & "'.", 15)
            End Select
            LastError = 0
            Return Flow.Normal
        End Function

        ' ---------------------------------------------------------------- variables and expressions

        Friend Function VarValue(name As String) As Object
            Dim v As Variable = Nothing
            If Scope.Vars.TryGetValue(name, v) Then Return v.Value
            Throw New TsqlError(137, "Must declare the scalar variable """ & name & """.", 15)
        End Function

        Friend Function VarType(name As String) As TypeSpec
            Dim v As Variable = Nothing
            Return If(Scope.Vars.TryGetValue(name, v), v.Type, Nothing)
        End Function

        Friend Function TableVarName(name As String) As String
            Dim n As String = Nothing
            Return If(Scope.TableVars.TryGetValue(name, n), n, Nothing)
        End Function

        Friend Sub SetVar(name As String, value As Object)
            Dim v As Variable = Nothing
            If Not Scope.Vars.TryGetValue(name, v) Then Throw New TsqlError(137, "Must declare the scalar variable """ & name & """.", 15)
            v.Value = ConvertTo(value, v.Type, -1, DateFormat)
        End Sub

        Friend Function SystemVariable(name As String) As Object
            Select Case name.ToUpperInvariant()
                Case "@@ROWCOUNT" : Return CLng(RowCount)
                Case "@@IDENTITY" : Return LastIdentity
                Case "@@ERROR" : Return CLng(LastError)
                Case "@@TRANCOUNT" : Return CLng(TranDepth)
                Case "@@FETCH_STATUS" : Return CLng(FetchStatus)
                Case "@@SERVERNAME" : Return Environment.MachineName
                Case "@@SERVICENAME" : Return "MSSQLSERVER"
                Case "@@VERSION" : Return "Microsoft SQL Server 2019 (RTM) - 15.0.2000.5 (X64) - stand-in over SQLite " & TextOf(Scalar("SELECT sqlite_version()"))
                Case "@@SPID" : Return CLng(Spid)
                Case "@@LANGUAGE" : Return "us_english"
                ' This value is fixed at 7 (Sunday first). SET DATEFIRST falls through DoSet
                ' without effect, so weekday parts always count from Sunday here, whereas SQL
                ' Server follows the session setting.
                Case "@@DATEFIRST" : Return 7L
                Case "@@NESTLEVEL" : Return CLng(Scope.Nest)
                Case "@@MAX_PRECISION" : Return 38L
                ' All three read 0 here. In SQL Server, @@LOCK_TIMEOUT is -1 until SET
                ' LOCK_TIMEOUT is run, and @@OPTIONS reflects the session's SET options.
                Case "@@OPTIONS", "@@LOCK_TIMEOUT", "@@TEXTSIZE" : Return 0L
            End Select
            Throw New TsqlError(137, "Must declare the scalar variable """ & name & """.", 15)
        End Function

        Friend Function Eval(toks As List(Of Token)) As Object
            Dim tr As New Translator(Me)
            Return Scalar("SELECT " & tr.Expr(toks), tr.Params)
        End Function

        Private Function EvalCond(toks As List(Of Token)) As Boolean
            Dim tr As New Translator(Me)
            Return CLng(Scalar("SELECT CASE WHEN " & tr.Expr(toks) & " THEN 1 ELSE 0 END", tr.Params)) = 1
        End Function

        Private Function ParseType(toks As List(Of Token), Optional declared As Boolean = True) As TypeSpec
            Dim text = Translator.TokText(toks)
            Dim t = TypeSpec.Parse(text)
            If t Is Nothing Then Throw New TsqlError(2715, "Column, parameter, or variable #1: Cannot find data type " & text & ".")
            If declared AndAlso (t.IsString OrElse t.IsBinary) AndAlso t.Length = -2 Then t.Length = 1
            Return t
        End Function

        Private Sub DoDeclare(rest As List(Of Token))
            For Each it In If(rest.Count > 1 AndAlso rest(1).IsWord("CURSOR", "INSENSITIVE", "SCROLL"), {rest}.ToList(), Translator.SplitTop(rest))
                If it.Count = 0 Then Continue For
                Dim name = it(0).Text
                Dim k = 1
                If k < it.Count AndAlso it(k).IsWord("AS") Then k += 1
                If k < it.Count AndAlso it(k).IsWord("CURSOR", "INSENSITIVE", "SCROLL") Then
                    Dim f = it.FindIndex(Function(x) x.IsWord("FOR"))
                    Dim q = it.Skip(f + 1).ToList()
                    Dim fu = Translator.FindTop(q, 0, "FOR")
                    If fu >= 0 Then q = q.Take(fu).ToList()
                    Scope.Cursors(name) = New CursorState With {.Query = q}
                    Continue For
                End If
                If k < it.Count AndAlso it(k).IsWord("TABLE") Then
                    Dim tname = NextTempName("tv_")
                    Dim p = k + 1
                    CreateTable("temp", tname, New Translator(Me).ResolveNames(it.GetRange(p + 1, Translator.Match(it, p) - p - 1)))
                    Scope.TableVars(name) = tname
                    Continue For
                End If
                Dim eq = it.FindIndex(k, Function(x) x.IsOp("="))
                Dim type = ParseType(it.GetRange(k, If(eq < 0, it.Count, eq) - k))
                Scope.Vars(name) = New Variable With {.Type = type}
                If eq >= 0 Then SetVar(name, Eval(it.Skip(eq + 1).ToList()))
            Next
        End Sub

        Private Sub DoSet(t As List(Of Token))
            If t.Count >= 3 AndAlso t(1).Kind = TK.Var Then
                Dim name = t(1).Text
                Dim op = t(2).Text
                Dim v As Object
                If t.Count > 3 AndAlso t(3).IsWord("CURSOR") Then Throw New TsqlError(50000, "The stand-in does not keep cursor variables.")
                v = Eval(t.Skip(3).ToList())
                If op <> "=" Then
                    Dim cur = VarValue(name)
                    Select Case op
                        Case "+=" : v = Dispatch("tsql_add", {cur, v})
                        Case Else
                            v = Scalar("SELECT @a " & op(0) & " @b", New Dictionary(Of String, Object) From {{"@a", cur}, {"@b", v}})
                    End Select
                End If
                SetVar(name, v)
                RowCount = 1
                Return
            End If
            If t.Count < 2 Then Return
            ' Any option not listed here, such as ANSI_NULLS, DATEFIRST or LOCK_TIMEOUT, is
            ' accepted and silently ignored, because this Select has no Case Else.
            Select Case t(1).U
                Case "NOCOUNT" : NoCount = t(2).IsWord("ON")
                Case "FMTONLY" : FmtOnly = t(2).IsWord("ON")
                Case "NO_BROWSETABLE" : NoBrowseTable = t(2).IsWord("ON")
                Case "XACT_ABORT" : XactAbort = t(2).IsWord("ON")
                Case "DATEFORMAT"
                    Dim f = If(t(2).Kind = TK.Var, TextOf(VarValue(t(2).Text)), t(2).Text).ToLowerInvariant()
                    If Not {"mdy", "dmy", "ymd", "ydm", "myd", "dym"}.Contains(f) Then Throw New TsqlError(2741, "SET DATEFORMAT date order '" & f & "' is invalid.")
                    DateFormat = f
                Case "LANGUAGE"
                    Dim l = If(t(2).Kind = TK.Str, t(2).Text, t(2).Text).ToLowerInvariant()
                    ' SET LANGUAGE only picks the date order here. @@LANGUAGE keeps returning
                    ' us_english and DATENAME keeps English names, while in SQL Server both follow
                    ' the new language.
                    DateFormat = If(l.Contains("english") AndAlso Not l.Contains("british"), "mdy", If(l = "japanese" OrElse l = "chinese" OrElse l = "korean", "ymd", "dmy"))
            End Select
        End Sub

        Private Shared Function Printf(fmt As String, args As List(Of Object)) As String
            Dim k = 0
            Return Regex.Replace(fmt, "%[-+ 0#]*(\d+|\*)?(?:\.(\d+))?[hlI]*([sdiuxXoc%])", Function(m)
                                                                                           If m.Groups(3).Value = "%" Then Return "%"
                                                                                           Dim v = If(k < args.Count, args(k), Nothing)
                                                                                           k += 1
                                                                                           If NullOrDb(v) Then Return "(null)"
                                                                                           Dim s = If(m.Groups(3).Value = "x" OrElse m.Groups(3).Value = "X", Convert.ToInt64(v).ToString(m.Groups(3).Value), TextOf(v))
                                                                                           If m.Groups(1).Success AndAlso m.Groups(1).Value <> "*" Then s = If(m.Value.Contains("-"), s.PadRight(CInt(m.Groups(1).Value)), s.PadLeft(CInt(m.Groups(1).Value)))
                                                                                           Return s
                                                                                       End Function)
        End Function

        Private Sub DoRaise(rest As List(Of Token))
            If rest.Count = 0 OrElse Not rest(0).IsOp("(") Then Throw New TsqlError(102, "Incorrect syntax near 'RAISERROR'.", 15)
            Dim j = Translator.Match(rest, 0)
            Dim args = Translator.SplitTop(rest.GetRange(1, j - 1)).Select(Function(a) Eval(a)).ToList()
            ' A numeric message id is not looked up: RAISERROR(50001, 16, 1) raises the text
            ' 'Error 50001 raised.' here, whereas SQL Server takes the message text stored for
            ' that id.
            Dim msg = If(TypeOf args(0) Is String, Printf(CStr(args(0)), args.Skip(3).ToList()), "Error " & TextOf(args(0)) & " raised.")
            Dim sev = If(args.Count > 1, CInt(CLng(ConvertTo(args(1), New TypeSpec("int"), -1, DateFormat))), 16)
            If sev <= 10 Then
                Output.Add(New InfoMessage With {.Message = msg})
                Return
            End If
            Throw New TsqlError(If(TypeOf args(0) Is String, 50000, CInt(CLng(args(0)))), msg, CByte(Math.Min(sev, 25))) With {.State = If(args.Count > 2, CInt(CLng(ConvertTo(args(2), New TypeSpec("int"), -1, DateFormat))), 1)}
        End Sub

        ' ---------------------------------------------------------------- queries and DML

        Private Sub DoSelect(t As List(Of Token))
            Dim toks = New List(Of Token)(t)
            Dim intoTok As Token = Nothing
            Dim into = Translator.FindTop(toks, 1, "INTO")
            Dim from = Translator.FindTop(toks, 1, "FROM")
            If into > 0 AndAlso (from < 0 OrElse into < from) AndAlso Not toks(0).IsWord("WITH") Then
                Dim e = NameEnd(toks, into + 1)
                intoTok = New Translator(Me).ResolveNames(toks.GetRange(into + 1, e - into - 1))(0)
                toks.RemoveRange(into, e - into)
            End If
            Dim tr As New Translator(Me)
            Dim raw = RunQuery(tr.Query(toks), tr.Params)
            ' With FMTONLY ON the query still runs here and only its rows are dropped, while SQL
            ' Server returns the column metadata without processing any rows.
            If FmtOnly Then raw.Rows.Clear()
            If tr.AssignVars.Count > 0 Then
                If raw.Rows.Count > 0 Then
                    Dim last = raw.Rows.Last()
                    For i = 0 To Math.Min(tr.AssignVars.Count, last.Length) - 1
                        SetVar(tr.AssignVars(i), last(i))
                    Next
                End If
                RowCount = raw.Rows.Count
                Return
            End If
            Dim rs = BuildResult(raw, tr.Hints)
            If NoBrowseTable Then BrowseInfo(rs, tr, toks)
            RowCount = rs.Rows.Count
            If intoTok IsNot Nothing Then
                Atomic(Function()
                           CreateTableFromResult(intoTok, rs)
                           Return 0
                       End Function)
                If Not NoCount Then Output.Add(New RowCountResult With {.Count = RowCount})
            Else
                Output.Add(rs)
            End If
        End Sub

        ''' <summary>
        ''' SET NO_BROWSETABLE ON (CommandBehavior.KeyInfo): the columns a query reads plainly from a single
        ''' table get that table, their name in it, the key flag (the key the table is stored with: its
        ''' identity column when it has one, else its primary key), identity and nullability.
        ''' </summary>
        Private Sub BrowseInfo(rs As ResultSet, tr As Translator, toks As List(Of Token))
            Dim f = Translator.FindTop(toks, 1, "FROM")
            If tr.Tables.Count <> 1 OrElse f < 0 OrElse f + 1 >= toks.Count OrElse Translator.FindTop(toks, f, "UNION", "EXCEPT", "INTERSECT") > 0 Then Return
            Dim t = tr.Tables(0), n = toks(f + 1)
            If Not If(n.Kind = TK.Name, n.Parts.Last(), n.Text).Equals(t.Name, StringComparison.OrdinalIgnoreCase) Then Return
            Dim cols = tr.Columns(t.Schema, t.Name)
            For Each rc In rs.Columns
                Dim baseName As String = Nothing
                If Not tr.BaseNames.TryGetValue(rc.Name, baseName) Then baseName = rc.Name
                Dim c = cols.FirstOrDefault(Function(x) x.Name.Equals(baseName, StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Continue For
                rc.BaseTable = t.Name : rc.IsKey = c.Pk : rc.IsIdentity = c.IsIdentity : rc.Nullable = Not (c.NotNull OrElse c.Pk)
                If c.Name <> rc.Name Then rc.BaseColumn = c.Name
            Next
        End Sub

        Private Sub DoDml(t As List(Of Token))
            If FmtOnly Then Return
            Dim tr As New Translator(Me)
            Dim verb = t(0).U
            Dim plan = If(verb = "INSERT", tr.Insert(t), If(verb = "UPDATE", tr.Update(t), tr.Delete(t)))
            ResolveUpdatableView(plan)
            Dim triggers = TriggersFor(verb, plan)
            Dim n As Integer
            If plan.ExecSource IsNot Nothing Then
                Dim saved = Output
                Output = New List(Of ResultItem)
                Dim captured As List(Of ResultItem)
                Try
                    DoExec(plan.ExecSource)
                Finally
                    captured = Output
                    Output = saved
                End Try
                Output.AddRange(captured.Where(Function(x) Not TypeOf x Is ResultSet AndAlso Not TypeOf x Is RowCountResult))
                n = Atomic(Function() captured.OfType(Of ResultSet)().Sum(Function(rs) InsertRows(plan.Schema, plan.Table, plan.Columns, rs.Rows)))
            Else
                n = Atomic(Function()
                               If plan.Returning Then
                                   Dim raw = RunQuery(plan.Sql, tr.Params)
                                   Dim rs = BuildResult(raw, tr.Hints)
                                   If plan.OutputInto IsNot Nothing Then
                                       Dim ot = New Translator(Me).ResolveNames(New List(Of Token) From {plan.OutputInto})(0)
                                       Dim cols = If(plan.OutputIntoCols, GetColumns(TSchema(ot), TName(ot)).Where(Function(c) Not c.IsIdentity).Select(Function(c) c.Name).ToList())
                                       InsertRows(TSchema(ot), TName(ot), cols, rs.Rows)
                                   Else
                                       Output.Add(rs)
                                   End If
                                   Return raw.Rows.Count
                               End If
                               Return Exec(plan.Sql, tr.Params)
                           End Function)
            End If
            If verb = "INSERT" AndAlso n > 0 AndAlso HasIdentity(plan.Schema, plan.Table) Then
                LastIdentity = Scalar("SELECT last_insert_rowid()")
                Scope.ScopeIdentity = LastIdentity
            End If
            FireTriggers(triggers)
            RowCount = n
            If Not NoCount Then Output.Add(New RowCountResult With {.Count = n})
        End Sub

        Private Sub DoCursor(t As List(Of Token))
            Dim intoAt = t.FindIndex(Function(x) x.IsWord("INTO"))
            Dim nameTok = If(intoAt > 0, t(intoAt - 1), t.Last())
            Dim c As CursorState = Nothing
            ' Cursors live in the current scope, so one declared inside a procedure or dynamic SQL
            ' is not visible to its caller here, while SQL Server cursors are global to the
            ' connection by default.
            If Not Scope.Cursors.TryGetValue(nameTok.Text, c) Then Throw New TsqlError(16916, "A cursor with the name '" & nameTok.Text & "' does not exist.")
            Select Case t(0).U
                Case "OPEN"
                    Dim tr As New Translator(Me)
                    c.Rows = RunQuery(tr.Query(c.Query), tr.Params).Rows
                    c.Pos = 0
                Case "FETCH"
                    If c.Rows Is Nothing Then Throw New TsqlError(16917, "Cursor is not open.")
                    ' Every FETCH moves to the next row, because FIRST, LAST, PRIOR, ABSOLUTE and
                    ' RELATIVE are never read from the statement, unlike SQL Server's scroll
                    ' cursors.
                    If c.Pos < c.Rows.Count Then
                        Dim row = c.Rows(c.Pos)
                        c.Pos += 1
                        If intoAt > 0 Then
                            Dim vars = t.Skip(intoAt + 1).Where(Function(x) x.Kind = TK.Var).ToList()
                            For i = 0 To Math.Min(vars.Count, row.Length) - 1
                                SetVar(vars(i).Text, row(i))
                            Next
                        End If
                        FetchStatus = 0
                    Else
                        FetchStatus = -1
                    End If
                Case "CLOSE" : c.Rows = Nothing
                Case "DEALLOCATE" : Scope.Cursors.Remove(nameTok.Text)
            End Select
        End Sub

        ' ---------------------------------------------------------------- EXEC, procedures, functions

        Private Sub DoExec(t As List(Of Token))
            Dim i = 1
            If i < t.Count AndAlso t(i).IsOp("(") Then
                Dim j = Translator.Match(t, i)
                RunDynamic(TextOf(Eval(t.GetRange(i + 1, j - i - 1))), New Dictionary(Of String, Variable))
                Return
            End If
            Dim retVar As String = Nothing
            If i + 1 < t.Count AndAlso t(i).Kind = TK.Var AndAlso t(i + 1).IsOp("=") Then retVar = t(i).Text : i += 2
            Dim name As String
            If t(i).Kind = TK.Var Then
                name = TextOf(VarValue(t(i).Text)) : i += 1
            Else
                Dim e = NameEnd(t, i)
                name = String.Join(".", t.GetRange(i, e - i).Where(Function(x) Not x.IsOp(".")).Select(Function(x) x.Text))
                i = e
            End If
            Dim args As New List(Of ArgVal)
            For Each a In Translator.SplitTop(t.Skip(i).ToList())
                If a.Count = 0 Then Continue For
                Dim av As New ArgVal
                Dim k = 0
                If a.Count >= 3 AndAlso a(0).Kind = TK.Var AndAlso a(1).IsOp("=") Then av.Name = a(0).Text : k = 2
                Dim r = a.Skip(k).ToList()
                If r.Count > 1 AndAlso r.Last().IsWord("OUTPUT", "OUT") Then av.IsOutput = True : r.RemoveAt(r.Count - 1)
                If r.Count = 1 AndAlso r(0).IsWord("DEFAULT") Then
                    av.IsDefault = True
                ElseIf r.Count = 1 AndAlso r(0).Kind = TK.Var AndAlso Not r(0).Text.StartsWith("@@") Then
                    av.Value = VarValue(r(0).Text)
                    If av.IsOutput Then av.OutVar = r(0).Text
                ElseIf r.Count = 1 AndAlso ((r(0).Kind = TK.Word AndAlso Not r(0).IsWord("NULL")) OrElse r(0).Kind = TK.QIdent) Then
                    av.Value = r(0).Text
                Else
                    av.Value = Eval(r)
                End If
                args.Add(av)
            Next
            Dim status = CallProcedure(name, args)
            For Each av In args.Where(Function(x) x.OutVar IsNot Nothing)
                SetVar(av.OutVar, av.Value)
            Next
            If retVar IsNot Nothing Then SetVar(retVar, CLng(status))
        End Sub

        Private Sub RunDynamic(sql As String, vars As Dictionary(Of String, Variable))
            Dim sc As New Scope With {.Nest = Scope.Nest + 1}
            For Each kv In vars
                sc.Vars(kv.Key) = kv.Value
            Next
            Dim saved = Scope
            Scope = sc
            Try
                RunList(BatchParser.Parse(sql))
            Finally
                EndScope(sc)
                Scope = saved
            End Try
        End Sub

        ''' <summary>Drops the table variables of a finished batch, procedure or function.</summary>
        Friend Sub EndScope(sc As Scope, Optional keep As String = Nothing)
            If Conn Is Nothing Then Return
            For Each tv In sc.TableVars.Values
                If tv = keep Then Continue For
                Try
                    Exec("DROP TABLE IF EXISTS temp." & Q(tv) & "; DELETE FROM temp.__tsql_objects WHERE name = '" & tv & "'")
                Catch ex As TsqlError
                End Try
            Next
        End Sub

        Private Function ParseParams(toks As List(Of Token)) As List(Of ParamDef)
            Dim list As New List(Of ParamDef)
            For Each it In Translator.SplitTop(toks)
                If it.Count = 0 OrElse it(0).Kind <> TK.Var Then Continue For
                Dim p As New ParamDef With {.Name = it(0).Text}
                Dim k = 1
                If k < it.Count AndAlso it(k).IsWord("AS") Then k += 1
                Dim e = k
                While e < it.Count AndAlso Not it(e).IsOp("=") AndAlso Not it(e).IsWord("OUTPUT", "OUT", "READONLY", "VARYING")
                    e += 1
                End While
                p.Type = ParseType(it.GetRange(k, e - k))
                If e < it.Count AndAlso it(e).IsOp("=") Then
                    Dim d = e + 1
                    e = d
                    While e < it.Count AndAlso Not it(e).IsWord("OUTPUT", "OUT", "READONLY")
                        e += 1
                    End While
                    p.DefaultToks = it.GetRange(d, e - d)
                End If
                p.IsOutput = it.Skip(e).Any(Function(x) x.IsWord("OUTPUT", "OUT"))
                list.Add(p)
            Next
            Return list
        End Function

        Private Function ParseModule(m As ModuleInfo) As ModuleDef
            SyncLock ModuleCache
                Dim cached As ModuleDef = Nothing
                If ModuleCache.TryGetValue(m.Definition, cached) Then Return cached
            End SyncLock
            Dim toks = Tokenize(m.Definition)
            Dim d As New ModuleDef
            Dim k = toks.FindIndex(Function(x) x.IsWord("PROC", "PROCEDURE", "FUNCTION"))
            Dim i = NameEnd(toks, k + 1)
            Dim asAt As Integer
            If toks(k).IsWord("FUNCTION") Then
                Dim close = Translator.Match(toks, i)
                d.Params = ParseParams(toks.GetRange(i + 1, close - i - 1))
                Dim r = close + 2
                If toks(r).IsWord("TABLE") Then
                    asAt = toks.FindIndex(r, Function(x) x.IsWord("AS"))
                    Dim q = toks.Skip(asAt + 1).ToList()
                    If q.Count > 0 AndAlso q(0).IsWord("RETURN") Then q.RemoveAt(0)
                    While q.Count >= 2 AndAlso q(0).IsOp("(") AndAlso Translator.Match(q, 0) = q.Count - 1
                        q = q.GetRange(1, q.Count - 2)
                    End While
                    d.InlineQuery = q
                ElseIf toks(r).Kind = TK.Var Then
                    d.ReturnVar = toks(r).Text
                    Dim p = r + 2
                    Dim close2 = Translator.Match(toks, p)
                    d.ReturnDefs = toks.GetRange(p + 1, close2 - p - 1)
                    asAt = toks.FindIndex(close2, Function(x) x.IsWord("AS"))
                Else
                    asAt = r
                    While Not (toks(asAt).IsWord("AS") AndAlso Not toks(asAt - 1).IsWord("EXECUTE", "EXEC"))
                        asAt += 1
                    End While
                    d.ReturnType = ParseType(toks.GetRange(r, If(toks(r + 1).IsOp("("), Translator.Match(toks, r + 1) + 1, r + 1) - r), False)
                End If
            Else
                asAt = i
                Dim depth = 0
                While asAt < toks.Count
                    If toks(asAt).IsOp("(") Then depth += 1
                    If toks(asAt).IsOp(")") Then depth -= 1
                    If depth = 0 AndAlso toks(asAt).IsWord("AS") AndAlso toks(asAt - 1).Kind <> TK.Var AndAlso Not toks(asAt - 1).IsWord("EXECUTE", "EXEC") Then Exit While
                    asAt += 1
                End While
                Dim ptoks = toks.GetRange(i, asAt - i)
                If ptoks.Count > 0 AndAlso ptoks(0).IsOp("(") Then ptoks = ptoks.GetRange(1, Translator.Match(ptoks, 0) - 1)
                Dim w = Translator.FindTop(ptoks, 0, "WITH", "FOR")
                If w >= 0 Then ptoks = ptoks.Take(w).ToList()
                d.Params = ParseParams(ptoks)
            End If
            If d.InlineQuery Is Nothing Then d.Body = BatchParser.Parse(m.Definition.Substring(toks(asAt).EndPos))
            SyncLock ModuleCache
                ModuleCache(m.Definition) = d
            End SyncLock
            Return d
        End Function

        ''' <summary>A scope for a module call, with its parameters bound from the arguments.</summary>
        Private Function BindParams(name As String, d As ModuleDef, args As List(Of ArgVal)) As Scope
            If Scope.Nest >= 32 Then Throw New TsqlError(217, "Maximum stored procedure, function, trigger, or view nesting level exceeded (limit 32).")
            Dim sc As New Scope With {.Nest = Scope.Nest + 1}
            For Each a In args.Where(Function(x) x.Name IsNot Nothing)
                If Not d.Params.Any(Function(p) p.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase)) Then Throw New TsqlError(8145, a.Name & " is not a parameter for procedure " & name & ".")
            Next
            Dim positional = args.Where(Function(x) x.Name Is Nothing).ToList()
            If positional.Count > d.Params.Count Then Throw New TsqlError(8144, "Procedure or function " & name & " has too many arguments specified.")
            For pi = 0 To d.Params.Count - 1
                Dim p = d.Params(pi)
                Dim a = args.FirstOrDefault(Function(x) x.Name IsNot Nothing AndAlso x.Name.Equals(p.Name, StringComparison.OrdinalIgnoreCase))
                If a Is Nothing AndAlso pi < positional.Count Then a = positional(pi)
                Dim v As New Variable With {.Type = p.Type}
                If a IsNot Nothing AndAlso Not a.IsDefault Then
                    v.Value = ConvertTo(a.Value, p.Type, -1, DateFormat)
                ElseIf p.DefaultToks IsNot Nothing Then
                    v.Value = ConvertTo(Eval(p.DefaultToks), p.Type, -1, DateFormat)
                ElseIf Not p.IsOutput OrElse a Is Nothing Then
                    Throw New TsqlError(201, "Procedure or function '" & name & "' expects parameter '" & p.Name & "', which was not supplied.")
                End If
                sc.Vars(p.Name) = v
            Next
            Return sc
        End Function

        Friend Function CallProcedure(name As String, args As List(Of ArgVal)) As Integer
            Dim shortName = name.Split("."c).Last().Trim("["c, "]"c)
            Select Case shortName.ToLowerInvariant()
                Case "sp_executesql"
                    Dim sqlArg = args.FirstOrDefault(Function(a) a.Name Is Nothing OrElse a.Name.Equals("@stmt", StringComparison.OrdinalIgnoreCase))
                    If sqlArg Is Nothing Then Throw New TsqlError(201, "Procedure expects parameter '@statement', which was not supplied.")
                    Dim rest = args.Where(Function(a) a IsNot sqlArg).ToList()
                    Dim declArg = rest.FirstOrDefault(Function(a) a.Name Is Nothing OrElse a.Name.Equals("@params", StringComparison.OrdinalIgnoreCase))
                    Dim defs = If(declArg Is Nothing OrElse NullOrDb(declArg.Value), New List(Of ParamDef), ParseParams(Tokenize(TextOf(declArg.Value))))
                    rest.Remove(declArg)
                    Dim d As New ModuleDef With {.Params = defs}
                    Dim sc = BindParams("sp_executesql", d, rest)
                    Dim saved = Scope
                    Scope = sc
                    Try
                        RunList(BatchParser.Parse(TextOf(sqlArg.Value)))
                    Finally
                        EndScope(sc)
                        Scope = saved
                    End Try
                    CopyOutputs(d, sc, rest)
                    Return 0
                Case "sp_rename"
                    SpRename(TextOf(args(0).Value), TextOf(args(1).Value), If(args.Count > 2, TextOf(args(2).Value), Nothing))
                    Return 0
                Case "sp_helptext"
                    Dim m = FindModule(TextOf(args(0).Value), "P", "V", "FN", "TF", "IF", "TR")
                    If m Is Nothing Then Throw New TsqlError(15009, "The object '" & TextOf(args(0).Value) & "' does not exist in database '" & dbName & "' or is invalid for this operation.")
                    Dim rs As New ResultSet
                    rs.Columns.Add(New TypeSpec("nvarchar", 255).ToColumn("Text"))
                    For Each line In Regex.Split(m.Definition, "(?<=\n)")
                        If line <> "" Then rs.Rows.Add({line})
                    Next
                    Output.Add(rs)
                    Return 0
                ' These system procedures return status 0 and produce nothing here, whereas in SQL
                ' Server sp_who and sp_lock, for example, return result sets.
                Case "sp_reset_connection", "sp_addextendedproperty", "sp_updateextendedproperty", "sp_dropextendedproperty", "sp_configure", "sp_who", "sp_lock",
                     "sp_settriggerorder", "sp_refreshview", "sp_recompile", "sp_updatestats", "sp_changedbowner", "sp_dboption", "sp_addrolemember", "sp_droprolemember"
                    Return 0
            End Select
            Dim mi = FindModule(name, "P")
            If mi Is Nothing Then Throw New TsqlError(2812, "Could not find stored procedure '" & name & "'.")
            Dim def = ParseModule(mi)
            Dim ps = BindParams(mi.Name, def, args)
            Dim savedScope = Scope
            Scope = ps
            Try
                RunList(def.Body)
            Finally
                EndScope(ps)
                Scope = savedScope
            End Try
            CopyOutputs(def, ps, args)
            Return ps.ReturnValue
        End Function

        Private Sub CopyOutputs(d As ModuleDef, sc As Scope, args As List(Of ArgVal))
            Dim positional = args.Where(Function(x) x.Name Is Nothing).ToList()
            For pi = 0 To d.Params.Count - 1
                Dim p = d.Params(pi)
                If Not p.IsOutput Then Continue For
                Dim a = args.FirstOrDefault(Function(x) x.Name IsNot Nothing AndAlso x.Name.Equals(p.Name, StringComparison.OrdinalIgnoreCase))
                If a Is Nothing AndAlso pi < positional.Count Then a = positional(pi)
                If a IsNot Nothing AndAlso a.IsOutput Then
                    a.Value = sc.Vars(p.Name).Value
                    If a.Name Is Nothing Then a.Name = p.Name
                    a.WireType = p.Type.WireType()
                End If
            Next
        End Sub

        Private Function ModuleArgs(vals As List(Of Object)) As List(Of ArgVal)
            Return vals.Select(Function(v) New ArgVal With {.Value = v}).ToList()
        End Function

        Friend Function CallScalarFunction(m As ModuleInfo, vals As List(Of Object)) As Object
            Dim d = ParseModule(m)
            Dim sc = BindParams(m.Name, d, ModuleArgs(vals))
            sc.IsFunction = True
            Dim saved = Scope
            Scope = sc
            Try
                RunList(d.Body)
            Finally
                EndScope(sc)
                Scope = saved
            End Try
            Return ConvertTo(sc.ReturnObject, d.ReturnType, -1, DateFormat)
        End Function

        ''' <summary>Runs a table-valued function into a temporary table and returns the table's name.</summary>
        Friend Function MaterializeTableFunction(m As ModuleInfo, vals As List(Of Object)) As String
            Dim d = ParseModule(m)
            Dim sc = BindParams(m.Name, d, ModuleArgs(vals))
            sc.IsFunction = True
            Dim saved = Scope
            Dim savedOut = Output
            Scope = sc
            Dim tname = NextTempName("tvf_")
            Try
                If d.InlineQuery IsNot Nothing Then
                    Dim tr As New Translator(Me)
                    Dim rs = BuildResult(RunQuery(tr.Query(d.InlineQuery), tr.Params), tr.Hints)
                    CreateTableFromResult(New Token(TK.Name, tname) With {.Parts = {tname}, .Schema = "temp"}, rs)
                Else
                    CreateTable("temp", tname, New Translator(Me).ResolveNames(d.ReturnDefs))
                    sc.TableVars(d.ReturnVar) = tname
                    Output = New List(Of ResultItem)
                    RunList(d.Body)
                End If
            Finally
                EndScope(sc, tname)
                Scope = saved
                Output = savedOut
            End Try
            BatchTemps.Add(tname)
            Return tname
        End Function
    End Class

End Namespace
