' Stand-in for Microsoft SQL Server: translates T-SQL statements into SQLite SQL (names, functions,
' operators, TOP, OUTPUT, UPDATE/DELETE with joins, date and bit literals), binding @variables as
' SQLite parameters.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Namespace SqlServerStandIn

    Friend Class TableRef
        Public Schema As String
        Public Name As String
        Public [Alias] As String
    End Class

    ''' <summary>An INSERT/UPDATE/DELETE ready to run.</summary>
    Friend Class DmlPlan
        Public Sql As String
        Public Schema As String
        Public Table As String
        Public Returning As Boolean
        Public OutputInto As Token
        Public OutputIntoCols As List(Of String)
        Public ExecSource As List(Of Token)
        Public Columns As List(Of String)
    End Class

    Friend Class Translator
        Private ReadOnly S As EngineSession
        Public ReadOnly Params As New Dictionary(Of String, Object)
        Public ReadOnly Hints As New Dictionary(Of String, TypeSpec)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly AssignVars As New List(Of String)
        ''' <summary>Top-level select items by result name: the column they name, or Nothing for an expression.</summary>
        Public ReadOnly BaseNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Tables As New List(Of TableRef)
        Private ReadOnly colCache As New Dictionary(Of String, List(Of ColDef))(StringComparer.OrdinalIgnoreCase)
        Private paramSeq As Integer

        Public Sub New(session As EngineSession)
            S = session
        End Sub

        Public Shared Function Q(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Public Shared Function Match(toks As List(Of Token), i As Integer) As Integer
            Dim d = 0
            For j = i To toks.Count - 1
                If toks(j).IsOp("(") Then d += 1
                If toks(j).IsOp(")") Then
                    d -= 1
                    If d = 0 Then Return j
                End If
            Next
            Throw New TsqlError(102, "Incorrect syntax near '('.", 15)
        End Function

        ''' <summary>Splits at commas outside parentheses.</summary>
        Public Shared Function SplitTop(toks As List(Of Token), Optional sep As String = ",") As List(Of List(Of Token))
            Dim res As New List(Of List(Of Token)), cur As New List(Of Token), d = 0
            For Each t In toks
                If t.IsOp("(") Then d += 1
                If t.IsOp(")") Then d -= 1
                If d = 0 AndAlso t.IsOp(sep) Then
                    res.Add(cur) : cur = New List(Of Token)
                Else
                    cur.Add(t)
                End If
            Next
            If cur.Count > 0 OrElse res.Count > 0 Then res.Add(cur)
            Return res
        End Function

        ''' <summary>Index of the first word w at parenthesis depth 0 from start, or -1.</summary>
        Public Shared Function FindTop(toks As List(Of Token), start As Integer, ParamArray ws As String()) As Integer
            Dim d = 0
            For j = start To toks.Count - 1
                If toks(j).IsOp("(") Then d += 1
                If toks(j).IsOp(")") Then d -= 1
                If d = 0 AndAlso toks(j).IsWord(ws) Then Return j
            Next
            Return -1
        End Function

        Public Function AddParam(v As Object) As String
            paramSeq += 1
            Dim n = "@c" & paramSeq
            Params(n) = If(v, DBNull.Value)
            Return n
        End Function

        Private Shared Function RawTok(sql As String, Optional fname As String = Nothing) As Token
            Return New Token(TK.Raw, fname) With {.Sql = sql}
        End Function

        Public Shared Function TokText(toks As IEnumerable(Of Token)) As String
            Return String.Join(" ", toks.Select(Function(t) If(t.Kind = TK.Str, "'" & t.Text & "'", If(t.Kind = TK.QIdent, "[" & t.Text & "]", t.Text))))
        End Function

        ' ---------------------------------------------------------------- names

        ''' <summary>Pass 1: multi-part names, [brackets], dbo., databases, #temp, @table variables, catalog views.</summary>
        Public Function ResolveNames(toks As List(Of Token)) As List(Of Token)
            Dim res As New List(Of Token)
            Dim i = 0
            While i < toks.Count
                Dim t = toks(i)
                If t.Kind = TK.Var AndAlso Not t.Text.StartsWith("@@") Then
                    Dim tv = S.TableVarName(t.Text)
                    If tv IsNot Nothing Then
                        res.Add(New Token(TK.Name, t.Text) With {.Sql = Q(tv), .Parts = {tv}, .Schema = "temp"})
                        i += 1 : Continue While
                    End If
                End If
                If t.Kind <> TK.Word AndAlso t.Kind <> TK.QIdent Then res.Add(t) : i += 1 : Continue While
                Dim parts As New List(Of String) From {t.Text}
                Dim j = i
                While j + 1 < toks.Count AndAlso toks(j + 1).IsOp(".")
                    If j + 2 < toks.Count AndAlso (toks(j + 2).Kind = TK.Word OrElse toks(j + 2).Kind = TK.QIdent) Then
                        parts.Add(toks(j + 2).Text) : j += 2
                    ElseIf j + 2 < toks.Count AndAlso toks(j + 2).IsOp(".") Then
                        parts.Add("") : j += 1
                    Else
                        Exit While
                    End If
                End While
                If parts.Count = 1 AndAlso t.Kind = TK.Word AndAlso Not t.Text.StartsWith("#") Then
                    If Catalog.IsCatalogName(t.Text) AndAlso Not (i + 1 < toks.Count AndAlso toks(i + 1).IsOp("(")) AndAlso Not (i > 0 AndAlso toks(i - 1).IsOp(".")) Then
                        res.Add(CatalogAliased(CatalogTok(Nothing, t.Text), toks, i))
                    Else
                        res.Add(t)
                    End If
                    i += 1 : Continue While
                End If
                res.Add(ResolveParts(parts, t))
                i = j + 1
            End While
            Return res
        End Function

        Private Function CatalogTok(db As String, name As String) As Token
            Dim tbl = S.BuildCatalog(db, name)
            Return New Token(TK.Name, name) With {.Sql = "temp." & Q(tbl), .Parts = {tbl}, .Schema = "temp"}
        End Function

        Private Function ResolveParts(p As List(Of String), t As Token) As Token
            ' A four-part name has its first part discarded, so the object is looked up locally
            ' whatever server it names. SQL Server would resolve that part as a linked server.
            If p.Count = 4 Then p.RemoveAt(0)
            If p.Count >= 2 AndAlso p(0).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then p.RemoveAt(0)
            Dim isSchema = Function(x As String) x = "" OrElse x.Equals("dbo", StringComparison.OrdinalIgnoreCase)
            Dim isCat = Function(x As String) x.Equals("sys", StringComparison.OrdinalIgnoreCase) OrElse x.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase)
            If p.Count = 2 AndAlso Not isCat(p(0)) AndAlso Columns(Nothing, p(1)) IsNot Nothing AndAlso Columns(Nothing, p(0)) Is Nothing Then p.RemoveAt(0) ' a table of another schema (bdg.dg_session)
            If p.Count = 3 AndAlso isCat(p(1)) Then Return CatalogTok(p(0), p(1) & "." & p(2))
            If p.Count = 3 AndAlso isSchema(p(1)) Then
                Dim obj = p(2)
                If obj.StartsWith("#") Then Return New Token(TK.Name, obj) With {.Sql = Q(obj), .Parts = {obj}, .Schema = "temp"}
                Dim als = S.SchemaFor(p(0))
                If als = "main" Then Return New Token(TK.Name, obj) With {.Sql = Q(obj), .Parts = {obj}}
                Return New Token(TK.Name, obj) With {.Sql = als & "." & Q(obj), .Parts = {obj}, .Schema = als}
            End If
            If p.Count = 2 AndAlso isCat(p(0)) Then Return CatalogTok(Nothing, p(0) & "." & p(1))
            If p.Count = 1 Then
                Return New Token(TK.Name, p(0)) With {.Sql = Q(p(0)), .Parts = {p(0)}, .Schema = If(p(0).StartsWith("#"), "temp", Nothing)}
            End If
            If p.Count <= 3 AndAlso Columns(Nothing, p(0)) Is Nothing AndAlso Columns(Nothing, p(1)) IsNot Nothing Then Return ResolveParts(p.Skip(1).ToList(), t) ' schema.table[.column]: one SQLite schema holds every schema's tables, as CREATE TABLE puts them
            Return New Token(TK.Name, p.Last()) With {.Sql = String.Join(".", p.Select(Function(x) Q(x))), .Parts = p.ToArray()}
        End Function

        Private Shared Function NameOf2(t As Token) As String
            If t.Kind = TK.Name Then Return t.Parts.Last()
            Return t.Text
        End Function

        ''' <summary>Tables named in the statement, with their aliases.</summary>
        Public Sub CollectTables(toks As List(Of Token))
            For i = 0 To toks.Count - 1
                Dim t = toks(i)
                If Not (t.Kind = TK.Name OrElse t.IsIdent) OrElse (t.Kind = TK.Name AndAlso t.Parts.Length > 1) Then Continue For
                If i + 1 < toks.Count AndAlso toks(i + 1).IsOp("(") Then Continue For
                Dim schema = If(t.Kind = TK.Name, t.Schema, Nothing)
                Dim name = NameOf2(t)
                If Columns(schema, name) Is Nothing Then Continue For
                Dim r As New TableRef With {.Schema = schema, .Name = name}
                Dim k = i + 1
                If k < toks.Count AndAlso toks(k).IsWord("AS") Then k += 1
                If k < toks.Count AndAlso (toks(k).IsIdent OrElse (toks(k).Kind = TK.Name AndAlso toks(k).Parts.Length = 1)) Then r.Alias = NameOf2(toks(k))
                Tables.Add(r)
            Next
        End Sub

        Private ReadOnly tableNames As New Dictionary(Of String, HashSet(Of String))

        Public Function Columns(schema As String, table As String) As List(Of ColDef)
            Dim sch = If(schema, "main")
            If Not tableNames.ContainsKey(sch) Then
                Dim master = If(sch = "temp", "temp.sqlite_master", sch & ".sqlite_master")
                Dim names = S.RunQuery("SELECT name FROM " & master & " WHERE type IN ('table','view')" & If(sch = "main", " UNION ALL SELECT name FROM temp.sqlite_master WHERE type = 'table'", "")).Rows.Select(Function(r) CStr(r(0)))
                tableNames(sch) = New HashSet(Of String)(names, StringComparer.OrdinalIgnoreCase)
            End If
            If Not tableNames(sch).Contains(table) Then Return Nothing
            Dim key = If(schema, "") & "." & table
            If Not colCache.ContainsKey(key) Then colCache(key) = S.GetColumns(schema, table)
            Return colCache(key)
        End Function

        ''' <summary>The T-SQL type of a column reference, found among the statement's tables.</summary>
        Public Function ColumnType(t As Token) As TypeSpec
            If t Is Nothing Then Return Nothing
            Dim parts As String()
            If t.Kind = TK.Name Then
                parts = t.Parts
            ElseIf t.IsIdent Then
                parts = {t.Text}
            Else
                Return Nothing
            End If
            Dim col = parts.Last()
            For Each r In Tables
                If parts.Length > 1 Then
                    Dim qual = parts(parts.Length - 2)
                    If Not (qual.Equals(If(r.Alias, ""), StringComparison.OrdinalIgnoreCase) OrElse qual.Equals(r.Name, StringComparison.OrdinalIgnoreCase)) Then Continue For
                End If
                Dim cols = Columns(r.Schema, r.Name)
                If cols Is Nothing Then Continue For
                For Each c In cols
                    If c.Name.Equals(col, StringComparison.OrdinalIgnoreCase) Then Return c.Type
                Next
            Next
            Return Nothing
        End Function

        Private Shared Function IsCmp(t As Token) As Boolean
            Return t.Kind = TK.Op AndAlso (t.Text = "=" OrElse t.Text = "<" OrElse t.Text = ">" OrElse t.Text = "<=" OrElse t.Text = ">=" OrElse t.Text = "<>" OrElse t.Text = "!=")
        End Function

        Private Shared Function IsCol(toks As List(Of Token), k As Integer) As Boolean
            If k < 0 OrElse k >= toks.Count Then Return False
            If k + 1 < toks.Count AndAlso toks(k + 1).IsOp("(") Then Return False
            Return toks(k).Kind = TK.Name OrElse toks(k).IsIdent
        End Function

        ''' <summary>A string literal or variable written to or compared with a date/bit/uniqueidentifier column, converted.</summary>
        Public Function ConvertFor(t As Token, type As TypeSpec) As Token
            If type Is Nothing OrElse Not (type.IsDate OrElse type.Name = "bit" OrElse type.Name = "uniqueidentifier") Then Return t
            If t.Kind = TK.Str Then
                Dim v = ConvertTo(t.Text, type, -1, S.DateFormat)
                If TypeOf v Is String Then Return New Token(TK.Str, CStr(v))
                Return New Token(TK.Num, v.ToString())
            End If
            If t.Kind = TK.Var AndAlso Not t.Text.StartsWith("@@") Then
                Dim v = S.VarValue(t.Text)
                If TypeOf v Is String Then Return RawTok(AddParam(ConvertTo(v, type, -1, S.DateFormat)))
            End If
            Return t
        End Function

        ''' <summary>The type of the operand ending (or, when forward, starting) at k: a column, or CONVERT/CAST/GETDATE/DATEADD(...).</summary>
        Private Function OperandType(toks As List(Of Token), k As Integer, forward As Boolean) As TypeSpec
            If k < 0 OrElse k >= toks.Count Then Return Nothing
            If IsCol(toks, k) Then Return ColumnType(toks(k))
            Dim fn = k, open = -1, close = -1
            If forward AndAlso toks(k).Kind = TK.Word AndAlso k + 1 < toks.Count AndAlso toks(k + 1).IsOp("(") Then
                open = k + 1 : close = Match(toks, open)
            ElseIf Not forward AndAlso toks(k).IsOp(")") Then
                close = k
                Dim d = 0
                For j = k To 0 Step -1
                    If toks(j).IsOp(")") Then d += 1
                    If toks(j).IsOp("(") Then d -= 1
                    If d = 0 Then open = j : Exit For
                Next
                fn = open - 1
            End If
            If open < 1 OrElse fn < 0 OrElse toks(fn).Kind <> TK.Word Then Return Nothing
            Select Case toks(fn).U
                Case "GETDATE", "SYSDATETIME", "DATEADD", "GETUTCDATE" : Return New TypeSpec("datetime")
                Case "CONVERT", "TRY_CONVERT"
                    Dim comma = toks.FindIndex(open, Function(t) t.IsOp(","))
                    If comma > open AndAlso comma < close Then Return TypeSpec.Parse(TokText(toks.GetRange(open + 1, comma - open - 1)))
                Case "CAST", "TRY_CAST"
                    Dim asAt = toks.FindLastIndex(close, close - open, Function(t) t.IsWord("AS"))
                    If asAt > open Then Return TypeSpec.Parse(TokText(toks.GetRange(asAt + 1, close - asAt - 1)))
            End Select
            Return Nothing
        End Function

        Public Sub ConvertLiterals(toks As List(Of Token))
            For k = 0 To toks.Count - 1
                Dim t = toks(k)
                If t.Kind <> TK.Str AndAlso t.Kind <> TK.Var Then Continue For
                Dim type As TypeSpec = Nothing
                If k >= 2 AndAlso IsCmp(toks(k - 1)) Then
                    type = OperandType(toks, k - 2, False)
                ElseIf k + 2 < toks.Count AndAlso IsCmp(toks(k + 1)) AndAlso Not (k + 3 < toks.Count AndAlso toks(k + 3).IsOp(".")) Then
                    type = OperandType(toks, k + 2, True)
                ElseIf k >= 2 AndAlso toks(k - 1).IsWord("BETWEEN") Then
                    type = OperandType(toks, If(toks(k - 2).IsWord("NOT"), k - 3, k - 2), False)
                ElseIf k >= 4 AndAlso toks(k - 1).IsWord("AND") AndAlso toks(k - 3).IsWord("BETWEEN") Then
                    type = OperandType(toks, If(toks(k - 4).IsWord("NOT"), k - 5, k - 4), False)
                End If
                If type IsNot Nothing Then toks(k) = ConvertFor(t, type)
            Next
        End Sub

        ' ---------------------------------------------------------------- expressions

        ''' <summary>Names, literals and translation of an expression or query.</summary>
        Public Function Expr(toks As List(Of Token)) As String
            Dim r = ResolveNames(toks)
            CollectTables(r)
            ConvertLiterals(r)
            Return Seq(r)
        End Function

        Private Shared ReadOnly Same As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "LOWER", "UPPER", "LTRIM", "RTRIM", "REPLACE", "ABS", "COALESCE", "NULLIF", "IIF", "MAX", "MIN", "SUM", "AVG", "COUNT",
            "TRIM", "IFNULL", "SUBSTR", "TYPEOF", "LENGTH", "RANDOM", "INSTR", "ROW_NUMBER", "RANK", "DENSE_RANK", "LAG", "LEAD", "TOTAL"}
        Private Shared ReadOnly Prefixed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "LEN", "DATALENGTH", "LEFT", "RIGHT", "CHARINDEX", "CONCAT", "ISDATE", "ISNUMERIC", "REPLICATE", "SPACE", "STR",
            "STUFF", "REVERSE", "PATINDEX", "FORMAT", "QUOTENAME", "FLOOR", "CEILING", "POWER", "SQRT", "SIGN", "SQUARE",
            "LOG", "LOG10", "EXP", "PI", "RAND", "DATEFROMPARTS", "EOMONTH", "ROUND", "NEWID", "GETDATE", "GETUTCDATE",
            "DATEADD", "DATEDIFF", "DATEPART", "DATENAME", "CONCAT_WS", "ENCRYPTBYPASSPHRASE"}
        Private Shared ReadOnly SessionFuncs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "OBJECT_ID", "OBJECT_NAME", "DB_ID", "DB_NAME", "COL_LENGTH", "IDENT_CURRENT", "SCOPE_IDENTITY", "OBJECTPROPERTY",
            "OBJECT_DEFINITION", "SUSER_SNAME", "SUSER_NAME", "USER_NAME", "HOST_NAME", "APP_NAME", "SERVERPROPERTY",
            "ERROR_MESSAGE", "ERROR_NUMBER", "ERROR_SEVERITY", "ERROR_STATE", "ERROR_LINE", "ERROR_PROCEDURE", "SCHEMA_NAME",
            "SCHEMA_ID", "TYPE_NAME", "COLUMNPROPERTY", "DATABASEPROPERTYEX", "HAS_DBACCESS", "IS_MEMBER", "IS_SRVROLEMEMBER",
            "SYSTEM_USER", "CURRENT_USER", "USER_ID", "SUSER_ID", "XACT_STATE", "@@TRANCOUNT"}

        Private Function IsOperandEnd(t As Token) As Boolean
            Select Case t.Kind
                Case TK.QIdent, TK.Str, TK.Num, TK.Var, TK.Name, TK.Raw : Return True
                Case TK.Word : Return Not Token.Keywords.Contains(t.Text) OrElse t.IsWord("NULL", "END")
            End Select
            Return False
        End Function

        ''' <summary>Pass 2: translates a resolved token sequence (one nesting level) into SQLite text.</summary>
        Public Function Seq(toks As List(Of Token), Optional top As Boolean = False) As String
            Dim L As New List(Of Token)
            Dim i = 0
            While i < toks.Count
                Dim t = toks(i)
                If t.IsOp("(") Then
                    Dim j = Match(toks, i)
                    Dim inner = toks.GetRange(i + 1, j - i - 1)
                    ' IN () is a syntax error on SQL Server (SQLite takes it as an empty list).
                    If inner.Count = 0 AndAlso L.Count > 0 AndAlso L.Last().IsWord("IN") Then Throw New TsqlError(102, "Incorrect syntax near ')'.", 15)
                    Dim sql = Seq(inner)
                    If IsSetOperand(L, inner) Then L.Add(New Token(TK.Raw, Nothing) With {.Sql = "SELECT * FROM (" & sql & ")", .Inner = inner}) : i = j + 1 : Continue While
                    If ScalarSubquery(L, inner) Then sql = "CASE WHEN (SELECT COUNT(*) FROM (" & sql & ")) > 1 THEN tsql_many_rows() ELSE (" & sql & ") END"
                    L.Add(New Token(TK.Raw, Nothing) With {.Sql = "(" & sql & ")", .Inner = inner})
                    i = j + 1 : Continue While
                End If
                Dim dc = DerivedColumnList(toks, i, L)
                If dc >= 0 Then i = dc : Continue While
                Dim isCall = i + 1 < toks.Count AndAlso toks(i + 1).IsOp("(") AndAlso
                    (t.Kind = TK.Name OrElse t.Kind = TK.QIdent OrElse (t.Kind = TK.Word AndAlso (Not Token.Keywords.Contains(t.Text) OrElse t.IsWord("LEFT", "RIGHT"))))
                If isCall Then
                    Dim j = Match(toks, i + 1)
                    Dim argToks = toks.GetRange(i + 2, j - i - 2)
                    L.Add(CallTok(t, argToks))
                    i = j + 1 : Continue While
                End If
                L.Add(t)
                i += 1
            End While
            Rewrite(L)
            If top Then SelectList(L)
            Return Emit(L)
        End Function

        ''' <summary>A subquery used as an expression that may return more than one row (SQL Server's error 512 then).</summary>
        Private Shared Function ScalarSubquery(L As List(Of Token), inner As List(Of Token)) As Boolean
            If inner.Count < 2 OrElse Not inner(0).IsWord("SELECT") OrElse L.Count = 0 Then Return False
            Dim prev = L(L.Count - 1)
            If prev.IsOp(",") Then
                For k = L.Count - 1 To 0 Step -1
                    If L(k).IsWord("FROM", "JOIN", "APPLY") Then Return False
                    If L(k).IsWord("SELECT", "WHERE", "SET", "VALUES", "ON", "HAVING", "BY", "WHEN", "THEN", "ELSE") Then Exit For
                Next
            ElseIf Not (prev.Kind = TK.Op AndAlso Not prev.IsOp(".") OrElse prev.IsWord("SELECT", "WHEN", "THEN", "ELSE", "AND", "OR", "RETURN", "BETWEEN", "LIKE")) Then
                Return False
            End If
            ' At most one row anyway: TOP 1, no FROM, or an aggregate without GROUP BY or UNION.
            If inner(1).IsWord("TOP") AndAlso inner.Count > 2 AndAlso inner(2).Text = "1" Then Return False
            If FindTop(inner, 0, "FROM") < 0 Then Return False
            Return Not (inner.Count > 2 AndAlso inner(2).IsOp("(") AndAlso New String() {"COUNT", "SUM", "MAX", "MIN", "AVG"}.Contains(inner(1).Text.ToUpperInvariant()) AndAlso
                        FindTop(inner, 0, "GROUP", "UNION") < 0)
        End Function

        Private Function Emit(L As IEnumerable(Of Token)) As String
            Dim sb As New StringBuilder
            Dim prevDot = True
            For Each t In L
                Dim s = TokSql(t)
                Dim isDot = t.IsOp(".")
                If Not prevDot AndAlso Not isDot Then sb.Append(" "c)
                sb.Append(s)
                prevDot = isDot
            Next
            Return sb.ToString()
        End Function

        Private Function TokSql(t As Token) As String
            Select Case t.Kind
                Case TK.Name, TK.Raw : Return t.Sql
                Case TK.QIdent : Return Q(t.Text)
                Case TK.Str : Return "'" & t.Text.Replace("'", "''") & "'"
                Case TK.Num
                    If t.Text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                        Dim h = t.Text.Substring(2)
                        Return "X'" & If(h.Length Mod 2 = 1, "0" & h, h) & "'"
                    End If
                    Return t.Text
                Case TK.Var : Return VarParam(t.Text)
                Case TK.Op
                    If t.Text = "!<" Then Return ">="
                    If t.Text = "!>" Then Return "<="
                    Return t.Text
                Case Else
                    If t.IsWord("CURRENT_TIMESTAMP") Then Return "tsql_getdate()"
                    If t.Text.StartsWith("#") Then Return Q(t.Text)
                    Return t.Text
            End Select
        End Function

        Public Function VarParam(name As String) As String
            If name.StartsWith("@@") Then Return AddParam(S.SystemVariable(name))
            Dim p = "@v_" & New String(name.Substring(1).ToLowerInvariant().Select(Function(c) If(Char.IsLetterOrDigit(c), c, "_"c)).ToArray())
            Params(p) = S.VarValue(name)
            Return p
        End Function

        ''' <summary>Token-level rewrites at one level: TOP, table hints, COLLATE, string aliases, + .</summary>
        Private Sub Rewrite(L As List(Of Token))
            Dim k0 = 0
            While k0 < L.Count
                Dim k = k0
                k0 += 1
                If L(k).IsWord("SELECT", "UPDATE", "DELETE") Then
                    Dim m = k + 1
                    If m < L.Count AndAlso L(m).IsWord("DISTINCT", "ALL") Then m += 1
                    ' TOP n becomes a trailing LIMIT n here, and any PERCENT and WITH TIES words
                    ' are simply removed. So TOP 10 PERCENT returns 10 rows rather than ten
                    ' percent of them, and rows tied with the last one are not added, unlike SQL
                    ' Server.
                    If m + 1 < L.Count AndAlso L(m).IsWord("TOP") Then
                        Dim n = TokSql(L(m + 1))
                        Dim cnt = 2
                        If m + cnt < L.Count AndAlso L(m + cnt).IsWord("PERCENT") Then cnt += 1
                        If m + cnt + 1 < L.Count AndAlso L(m + cnt).IsWord("WITH") AndAlso L(m + cnt + 1).IsWord("TIES") Then cnt += 2
                        L.RemoveRange(m, cnt)
                        ' An UPDATE or DELETE reaching this step loses its TOP with no LIMIT put
                        ' in its place, so every matching row is affected. SQL Server would stop
                        ' at n rows.
                        If L(k).IsWord("SELECT") Then L.Add(RawTok("LIMIT " & n))
                    End If
                End If
            End While
            Dim k2 = 0
            While k2 < L.Count
                Dim t = L(k2)
                If t.IsWord("WITH") AndAlso k2 + 1 < L.Count AndAlso L(k2 + 1).Kind = TK.Raw AndAlso L(k2 + 1).Inner IsNot Nothing AndAlso L(k2 + 1).Inner.Count > 0 AndAlso
                   L(k2 + 1).Inner(0).IsWord("NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "NOWAIT", "READPAST", "TABLOCK", "TABLOCKX", "PAGLOCK", "XLOCK", "INDEX", "SERIALIZABLE", "READCOMMITTED", "REPEATABLEREAD") Then
                    ' Table hints such as NOLOCK, UPDLOCK or INDEX(...) are dropped without
                    ' effect, so they change neither locking nor index choice. SQL Server applies
                    ' them.
                    L.RemoveRange(k2, 2) : Continue While
                End If
                ' An OPTION (...) clause is removed whole, so query hints have no effect here,
                ' unlike SQL Server.
                If t.IsWord("OPTION") AndAlso k2 + 1 < L.Count AndAlso L(k2 + 1).Kind = TK.Raw Then L.RemoveRange(k2, 2) : Continue While
                If t.IsWord("COLLATE") AndAlso k2 + 1 < L.Count Then
                    ' Any collation name maps to one of only two collations: BINARY when the name
                    ' contains _CS or BIN, and TSQL otherwise. Collations that differ only in
                    ' other ways, such as accent sensitivity, behave alike here, unlike SQL
                    ' Server.
                    L(k2 + 1) = RawTok(If(L(k2 + 1).Text.IndexOf("_CS", StringComparison.OrdinalIgnoreCase) >= 0 OrElse L(k2 + 1).Text.IndexOf("BIN", StringComparison.OrdinalIgnoreCase) >= 0, "BINARY", "TSQL"))
                End If
                If t.Kind = TK.Str AndAlso k2 > 0 AndAlso L(k2 - 1).IsWord("AS") Then L(k2) = RawTok(Q(t.Text))
                k2 += 1
            End While
            Dim kd = 1
            While kd < L.Count - 1
                If L(kd).IsOp("/") AndAlso IsOperandEnd(L(kd - 1)) Then
                    Dim re = OperandEnd(L, kd + 1)
                    Dim span = L.GetRange(kd + 1, re - kd)
                    L.RemoveRange(kd + 1, re - kd)
                    L.Insert(kd + 1, New Token(TK.Raw, Nothing) With {.Sql = "tsql_divisor(" & Emit(span) & ")", .Inner = span})
                End If
                kd += 1
            End While
            Do
                Dim idx = -1
                For k = 1 To L.Count - 1
                    If L(k).IsOp("+") AndAlso IsOperandEnd(L(k - 1)) AndAlso k + 1 < L.Count Then idx = k : Exit For
                Next
                If idx < 0 Then Exit Do
                Dim ls = LeftStart(L, idx - 1), re = RightEnd(L, idx + 1)
                Dim sql = "tsql_add(" & Emit(L.GetRange(ls, idx - ls)) & ", " & Emit(L.GetRange(idx + 1, re - idx)) & ")"
                Dim span = L.GetRange(ls, re - ls + 1)
                L.RemoveRange(ls, re - ls + 1)
                L.Insert(ls, New Token(TK.Raw, Nothing) With {.Sql = sql, .Inner = span})
            Loop
        End Sub

        Private Function OperandStart(L As List(Of Token), k As Integer) As Integer
            If L(k).IsWord("END") Then
                Dim d = 0
                For j = k To 0 Step -1
                    If L(j).IsWord("END") Then d += 1
                    If L(j).IsWord("CASE") Then
                        d -= 1
                        If d = 0 Then Return j
                    End If
                Next
            End If
            Return k
        End Function

        Private Function LeftStart(L As List(Of Token), k As Integer) As Integer
            k = OperandStart(L, k)
            While k >= 2 AndAlso L(k - 1).Kind = TK.Op AndAlso (L(k - 1).Text = "*" OrElse L(k - 1).Text = "/" OrElse L(k - 1).Text = "%") AndAlso IsOperandEnd(L(k - 2))
                k = OperandStart(L, k - 2)
            End While
            If k >= 1 AndAlso (L(k - 1).IsOp("-") OrElse L(k - 1).IsOp("~")) AndAlso (k = 1 OrElse Not IsOperandEnd(L(k - 2))) Then k -= 1
            Return k
        End Function

        Private Function OperandEnd(L As List(Of Token), k As Integer) As Integer
            While k < L.Count - 1 AndAlso (L(k).IsOp("-") OrElse L(k).IsOp("+") OrElse L(k).IsOp("~"))
                k += 1
            End While
            If L(k).IsWord("CASE") Then
                Dim d = 0
                For j = k To L.Count - 1
                    If L(j).IsWord("CASE") Then d += 1
                    If L(j).IsWord("END") Then
                        d -= 1
                        If d = 0 Then Return j
                    End If
                Next
            End If
            Return k
        End Function

        Private Function RightEnd(L As List(Of Token), k As Integer) As Integer
            k = OperandEnd(L, k)
            While k + 2 < L.Count AndAlso L(k + 1).Kind = TK.Op AndAlso (L(k + 1).Text = "*" OrElse L(k + 1).Text = "/" OrElse L(k + 1).Text = "%")
                k = OperandEnd(L, k + 2)
            End While
            Return k
        End Function

        ''' <summary>The top-level select list: @v = assignments, als = expr, names of unnamed columns, type hints.</summary>
        Private Sub SelectList(L As List(Of Token))
            Dim s = L.FindIndex(Function(t) t.IsWord("SELECT"))
            If s < 0 Then Return
            Dim a = s + 1
            If a < L.Count AndAlso L(a).IsWord("DISTINCT", "ALL") Then a += 1
            Dim e = a
            While e < L.Count AndAlso Not L(e).IsWord("FROM", "INTO", "WHERE", "GROUP", "HAVING", "ORDER", "UNION", "EXCEPT", "INTERSECT", "LIMIT", "FOR")
                e += 1
            End While
            Dim items = SplitTop(L.GetRange(a, e - a))
            Dim outItems As New List(Of Token)
            For n = 0 To items.Count - 1
                Dim it = items(n)
                If it.Count = 0 AndAlso items.Count > 1 Then Throw New TsqlError(102, "Incorrect syntax near ','.", 15)
                If it.Count = 0 Then Continue For
                If it.Count >= 3 AndAlso it(0).Kind = TK.Var AndAlso it(1).IsOp("=") Then
                    AssignVars.Add(it(0).Text)
                    it = it.GetRange(2, it.Count - 2)
                ElseIf it.Count >= 3 AndAlso it(1).IsOp("=") AndAlso (it(0).Kind = TK.Str OrElse it(0).IsIdent OrElse (it(0).Kind = TK.Name AndAlso it(0).Parts.Length = 1)) Then
                    Dim als = If(it(0).Kind = TK.Name, it(0).Parts(0), it(0).Text)
                    it = it.GetRange(2, it.Count - 2)
                    it.Add(New Token(TK.Word, "AS")) : it.Add(RawTok(Q(als), als))
                End If
                Dim aliasName As String = Nothing
                Dim body = it
                If it.Count >= 3 AndAlso it(it.Count - 2).IsWord("AS") Then
                    aliasName = NameText(it.Last()) : body = it.GetRange(0, it.Count - 2)
                ElseIf it.Count >= 2 AndAlso (it.Last().Kind = TK.Str OrElse it.Last().IsIdent OrElse (it.Last().Kind = TK.Name AndAlso it.Last().Parts.Length = 1)) AndAlso IsOperandEnd(it(it.Count - 2)) AndAlso Not it(it.Count - 2).IsOp(".") Then
                    aliasName = NameText(it.Last()) : body = it.GetRange(0, it.Count - 1)
                    it = New List(Of Token)(body) From {New Token(TK.Word, "AS"), RawTok(Q(aliasName))}
                End If
                Dim plain = body.Count = 1 AndAlso (body(0).Kind = TK.Name OrElse body(0).IsIdent) OrElse body.Any(Function(t) t.IsOp("*") AndAlso body.Count <= 3)
                If aliasName Is Nothing AndAlso Not plain Then
                    aliasName = "__c" & n
                    it = New List(Of Token)(it) From {New Token(TK.Word, "AS"), RawTok(Q(aliasName))}
                End If
                Dim hintName = If(aliasName, If(plain AndAlso body.Count = 1, NameText(body(0)), Nothing))
                If hintName IsNot Nothing Then
                    BaseNames(hintName) = If(plain AndAlso body.Count = 1, NameText(body(0)), Nothing)
                    Dim h = Hint(body)
                    If h IsNot Nothing Then Hints(hintName) = h
                End If
                If outItems.Count > 0 Then outItems.Add(New Token(TK.Op, ","))
                outItems.AddRange(it)
            Next
            L.RemoveRange(a, e - a)
            L.InsertRange(a, outItems)
        End Sub

        Private Shared Function NameText(t As Token) As String
            If t.Kind = TK.Raw Then Return If(t.Text, t.Sql.Trim(""""c))
            If t.Kind = TK.Name Then Return t.Parts.Last()
            Return t.Text
        End Function

        ''' <summary>The T-SQL type of a select item that SQLite cannot name.</summary>
        Private Function Hint(body As List(Of Token)) As TypeSpec
            If body.Count > 1 Then Return ArithHint(body)
            If body.Count = 0 Then Return Nothing
            Dim t = body(0)
            Select Case t.Kind
                Case TK.Var
                    If t.Text.StartsWith("@@") Then
                        Select Case t.Text.ToUpperInvariant()
                            Case "@@IDENTITY" : Return New TypeSpec("numeric", , 38, 0)
                            Case "@@SERVERNAME", "@@SERVICENAME", "@@LANGUAGE" : Return New TypeSpec("nvarchar", 128)
                            Case "@@VERSION" : Return New TypeSpec("nvarchar", 300)
                            Case Else : Return New TypeSpec("int")
                        End Select
                    End If
                    Return S.VarType(t.Text)
                Case TK.Name, TK.QIdent, TK.Word : Return ColumnType(t)
                Case TK.Str : Return New TypeSpec("varchar", Math.Max(1, t.Text.Length))
                Case TK.Raw
                    If t.Text Is Nothing Then Return If(t.Inner IsNot Nothing, Hint(t.Inner), Nothing)
                    Select Case t.Text
                        Case "CAST", "CONVERT", "TRY_CAST", "TRY_CONVERT"
                            Dim ct = TypeSpec.Parse(t.Schema)
                            If ct IsNot Nothing AndAlso ct.IsString AndAlso ct.Length = -2 Then ct.Length = 30
                            Return ct
                        Case "GETDATE", "SYSDATETIME", "GETUTCDATE", "SYSUTCDATETIME", "DATEADD", "CURRENT_TIMESTAMP", "EOMONTH", "DATEFROMPARTS" : Return New TypeSpec("datetime")
                        Case "COUNT", "LEN", "CHARINDEX", "DATEDIFF", "DATEPART", "YEAR", "MONTH", "DAY", "OBJECT_ID", "DB_ID", "COL_LENGTH", "PATINDEX", "UNICODE", "ASCII", "ISDATE", "ISNUMERIC", "DATALENGTH"
                            Return New TypeSpec("int")
                        Case "COUNT_BIG" : Return New TypeSpec("bigint")
                        Case "DB_NAME", "OBJECT_NAME", "SUSER_SNAME", "SUSER_NAME", "USER_NAME", "HOST_NAME", "APP_NAME", "SCHEMA_NAME" : Return New TypeSpec("nvarchar", 128)
                        Case "SCOPE_IDENTITY", "IDENT_CURRENT" : Return New TypeSpec("numeric", , 38, 0)
                        Case "NEWID" : Return New TypeSpec("uniqueidentifier")
                        Case "ISNULL", "COALESCE", "MAX", "MIN", "SUM", "AVG", "ABS", "ROUND", "IFNULL"
                            Dim h = If(t.Inner Is Nothing, Nothing, Hint(t.Inner))
                            If h IsNot Nothing AndAlso (t.Text = "SUM" OrElse t.Text = "AVG") AndAlso h.IsDecimal Then h = New TypeSpec(h.Name, , 38, h.Scale)
                            If h IsNot Nothing AndAlso (t.Text = "SUM" OrElse t.Text = "AVG") AndAlso (h.Name = "smallint" OrElse h.Name = "tinyint" OrElse h.Name = "bit") Then h = New TypeSpec("int")
                            Return h
                    End Select
            End Select
            Return Nothing
        End Function

        ''' <summary>The type of arithmetic (or concatenation) over operands whose types are known.</summary>
        Private Function ArithHint(body As List(Of Token)) As TypeSpec
            Dim res As TypeSpec = Nothing
            Dim divides = False
            For Each t In body
                If t.Kind = TK.Op Then
                    If "+-*/%".Contains(t.Text) AndAlso t.Text.Length = 1 Then divides = divides OrElse t.Text = "/" : Continue For
                    Return Nothing
                End If
                Dim h = If(t.Kind = TK.Num, If(t.Text.Contains("."), New TypeSpec("decimal", , 38, t.Text.Length - t.Text.IndexOf("."c) - 1), New TypeSpec("int")), Hint(New List(Of Token) From {t}))
                If h Is Nothing Then Return Nothing
                If h.IsString Then Return New TypeSpec("nvarchar", 4000)
                If res Is Nothing OrElse h.IsDate Then
                    res = h
                ElseIf res.IsDate Then
                ElseIf h.Name = "float" OrElse h.Name = "real" OrElse res.Name = "float" Then
                    res = New TypeSpec("float")
                ElseIf h.IsDecimal OrElse res.IsDecimal Then
                    res = New TypeSpec("decimal", , 38, Math.Max(If(h.IsDecimal, h.Scale, 0), If(res.IsDecimal, res.Scale, 0)))
                ElseIf h.Name = "bigint" Then
                    res = h
                End If
            Next
            If res IsNot Nothing AndAlso divides AndAlso res.IsDecimal Then res.Scale = Math.Max(res.Scale, 6)
            If res IsNot Nothing AndAlso (res.Name = "bit" OrElse res.Name = "smallint" OrElse res.Name = "tinyint") Then res = New TypeSpec("int")
            Return res
        End Function

        ' ---------------------------------------------------------------- function calls

        Private Function CallTok(nameTok As Token, argToks As List(Of Token)) As Token
            Dim fname = NameOf2(nameTok)
            Dim u = fname.ToUpperInvariant()
            Dim args = If(argToks.Count = 0, New List(Of List(Of Token)), SplitTop(argToks))
            Dim first = If(args.Count > 0, args(0), Nothing)
            Dim tok = RawTok(Nothing, u)
            tok.Inner = first
            Dim isUser = nameTok.Kind <> TK.Word AndAlso (nameTok.Kind = TK.QIdent OrElse nameTok.Parts.Length > 1 OrElse S.FindModule(fname, "FN", "TF", "IF") IsNot Nothing)
            Dim A = Function(k As Integer) Seq(args(k))
            Dim allFrom = Function(from As Integer) String.Join(", ", Enumerable.Range(from, Math.Max(0, args.Count - from)).Select(Function(k) Seq(args(k))))
            If isUser OrElse (Not Same.Contains(u) AndAlso Not Prefixed.Contains(u) AndAlso S.FindModule(fname, "FN", "TF", "IF") IsNot Nothing) Then
                tok.Sql = UserFunction(fname, args)
                Return tok
            End If
            Select Case u
                Case "ISNULL" : tok.Sql = "ifnull(" & allFrom(0) & ")"
                Case "SUBSTRING" : tok.Sql = "substr(" & allFrom(0) & ")"
                ' CHAR and NCHAR both map to SQLite's char(). SQLite builds the character for any
                ' code point, whereas SQL Server's CHAR returns NULL for a code outside 0 to 255.
                Case "CHAR", "NCHAR" : tok.Sql = "char(" & allFrom(0) & ")"
                Case "ASCII", "UNICODE" : tok.Sql = "unicode(" & allFrom(0) & ")"
                Case "COUNT_BIG" : tok.Sql = "count(" & allFrom(0) & ")"
                Case "SYSDATETIME", "CURRENT_TIMESTAMP" : tok.Sql = "tsql_getdate()"
                Case "SYSUTCDATETIME" : tok.Sql = "tsql_getutcdate()"
                Case "YEAR", "MONTH", "DAY" : tok.Sql = "tsql_datepart('" & u & "', " & allFrom(0) & ")"
                Case "DATEADD", "DATEDIFF", "DATEPART", "DATENAME"
                    tok.Sql = "tsql_" & u.ToLowerInvariant() & "('" & TokText(args(0)) & "', " & allFrom(1) & ")"
                Case "CONVERT", "TRY_CONVERT"
                    tok.Schema = TokText(args(0))
                    If TypeSpec.Parse(tok.Schema) Is Nothing Then Throw New TsqlError(243, "Type " & tok.Schema & " is not a defined system type.")
                    tok.Sql = "tsql_convert('" & tok.Schema & "', " & A(1) & ", " & If(args.Count > 2, A(2), "-1") & ", " & If(u = "CONVERT", "0", "1") & ")"
                Case "CAST", "TRY_CAST"
                    Dim asAt = -1
                    Dim d = 0
                    For k = 0 To argToks.Count - 1
                        If argToks(k).IsOp("(") Then d += 1
                        If argToks(k).IsOp(")") Then d -= 1
                        If d = 0 AndAlso argToks(k).IsWord("AS") Then asAt = k
                    Next
                    If asAt < 0 Then Throw New TsqlError(1035, "Incorrect syntax near 'CAST', expected 'AS'.", 15)
                    tok.Schema = TokText(argToks.GetRange(asAt + 1, argToks.Count - asAt - 1))
                    If TypeSpec.Parse(tok.Schema) Is Nothing Then Throw New TsqlError(243, "Type " & tok.Schema & " is not a defined system type.")
                    tok.Inner = argToks.GetRange(0, asAt)
                    tok.Sql = "tsql_convert('" & tok.Schema & "', " & Seq(tok.Inner) & ", -1, " & If(u = "CAST", "0", "1") & ")"
                Case Else
                    If SessionFuncs.Contains(u) Then
                        tok.Sql = SessionFunction(u, args)
                    ElseIf Prefixed.Contains(u) Then
                        tok.Sql = "tsql_" & u.ToLowerInvariant() & "(" & allFrom(0) & ")"
                    Else
                        tok.Sql = fname & "(" & allFrom(0) & ")"
                    End If
            End Select
            Return tok
        End Function

        ''' <summary>No column references: literals, variables, operators, function calls, keywords, type names.</summary>
        Private Shared Function IsConstant(arg As List(Of Token)) As Boolean
            For i = 0 To arg.Count - 1
                Dim t = arg(i)
                If t.Kind = TK.Name OrElse t.Kind = TK.QIdent Then Return False
                If t.Kind = TK.Word AndAlso Not Token.Keywords.Contains(t.Text) AndAlso Not (i + 1 < arg.Count AndAlso arg(i + 1).IsOp("(")) AndAlso TypeSpec.Parse(t.Text) Is Nothing Then Return False
            Next
            Return True
        End Function

        Private Function ArgValues(args As List(Of List(Of Token))) As List(Of Object)
            Dim vals As New List(Of Object)
            For Each a In args
                If Not IsConstant(a) Then Return Nothing
                If a.Count = 1 AndAlso a(0).Kind = TK.Str Then
                    vals.Add(a(0).Text)
                ElseIf a.Count = 1 AndAlso a(0).Kind = TK.Var AndAlso Not a(0).Text.StartsWith("@@") Then
                    vals.Add(S.VarValue(a(0).Text))
                Else
                    vals.Add(S.Scalar("SELECT " & Seq(a), Params))
                End If
            Next
            Return vals
        End Function

        Private Function SessionFunction(u As String, args As List(Of List(Of Token))) As String
            Dim vals = ArgValues(args)
            If vals IsNot Nothing Then Return AddParam(S.SessionFunction(u, vals))
            If u = "OBJECT_NAME" Then Return "(SELECT name FROM temp." & Q(S.BuildCatalog(Nothing, "sysobjects")) & " WHERE id = (" & Seq(args(0)) & "))"
            If u = "OBJECT_ID" Then Return "(SELECT id FROM temp." & Q(S.BuildCatalog(Nothing, "sysobjects")) & " WHERE name = (" & Seq(args(0)) & "))"
            ' With an argument that is not constant, SCHEMA_NAME always yields 'dbo' whatever
            ' schema id it is given. SQL Server returns the name of the schema with that id.
            If u = "SCHEMA_NAME" Then Return "'dbo'"
            Throw New TsqlError(8116, "Argument data type is invalid for argument 1 of " & u.ToLowerInvariant() & " function.")
        End Function

        Private Function UserFunction(fname As String, args As List(Of List(Of Token))) As String
            Dim m = S.FindModule(fname, "FN", "TF", "IF")
            If m Is Nothing Then Throw New TsqlError(4121, "Cannot find either column ""dbo"" or the user-defined function or aggregate ""dbo." & fname & """, or the name is ambiguous.")
            Dim vals = ArgValues(args)
            If vals Is Nothing AndAlso m.Type = "FN" Then Return "tsql_udf('" & m.Name.Replace("'", "''") & "'" & String.Concat(args.Select(Function(a) ", " & Seq(a))) & ")"
            ' A table-valued function is materialized once from constant or variable arguments.
            ' Column references as arguments, as under CROSS APPLY, raise error 50000 here, while
            ' SQL Server evaluates the function per row.
            If vals Is Nothing Then Throw New TsqlError(50000, "The stand-in runs table-valued function '" & fname & "' only with constant or variable arguments.")
            If m.Type = "FN" Then Return AddParam(S.CallScalarFunction(m, vals))
            Return Q(S.MaterializeTableFunction(m, vals))
        End Function

        ' ---------------------------------------------------------------- statements

        ''' <summary>A query (SELECT, or WITH ... SELECT) with its select list processed.</summary>
        Public Function Query(toks As List(Of Token)) As String
            Dim r = ResolveNames(toks)
            CollectTables(r)
            ConvertLiterals(r)
            Dim sql = Seq(r, True)
            For Each t In Tables
                For Each c In If(Columns(t.Schema, t.Name), New List(Of ColDef)).Where(Function(x) x.IsIdentity AndAlso Not Hints.ContainsKey(x.Name))
                    Hints(c.Name) = c.Type
                Next
            Next
            Return sql
        End Function

        Private Function OutputList(toks As List(Of Token)) As String
            Dim res As New List(Of Token)
            Dim i = 0
            While i < toks.Count
                Dim t = toks(i)
                ' inserted.x and deleted.x both become the plain column x inside a RETURNING
                ' clause. For an UPDATE, SQLite's RETURNING reports values after the change, so
                ' deleted.x gives the new value here. SQL Server would give the value from before
                ' the update.
                If t.Kind = TK.Name AndAlso t.Parts.Length = 2 AndAlso (t.Parts(0).Equals("inserted", StringComparison.OrdinalIgnoreCase) OrElse t.Parts(0).Equals("deleted", StringComparison.OrdinalIgnoreCase)) Then
                    res.Add(New Token(TK.Name, t.Parts(1)) With {.Sql = Q(t.Parts(1)), .Parts = {t.Parts(1)}})
                ElseIf t.IsWord("INSERTED", "DELETED") AndAlso i + 2 < toks.Count AndAlso toks(i + 1).IsOp(".") Then
                    i += 1
                Else
                    res.Add(t)
                End If
                i += 1
            End While
            Return Seq(res, True)
        End Function

        ''' <summary>Cuts "OUTPUT list [INTO target [(cols)]]" out of toks (between a and b) into the plan.</summary>
        Private Function CutOutput(toks As List(Of Token), a As Integer, b As Integer, plan As DmlPlan) As String
            Dim part = toks.GetRange(a + 1, b - a - 1)
            toks.RemoveRange(a, b - a)
            Dim into = FindTop(part, 0, "INTO")
            If into >= 0 Then
                plan.OutputInto = part(into + 1)
                If into + 2 < part.Count AndAlso part(into + 2).IsOp("(") Then
                    plan.OutputIntoCols = part.GetRange(into + 3, Match(part, into + 2) - into - 3).Where(Function(t) Not t.IsOp(",")).Select(Function(t) NameOf2(t)).ToList()
                End If
                part = part.GetRange(0, into)
            End If
            plan.Returning = True
            Return OutputList(part)
        End Function

        Public Function Insert(toks0 As List(Of Token)) As DmlPlan
            Dim toks = ResolveNames(toks0)
            Dim plan As New DmlPlan
            Dim i = 1
            If i < toks.Count AndAlso toks(i).IsWord("INTO") Then i += 1
            Dim target = toks(i)
            plan.Schema = If(target.Kind = TK.Name, target.Schema, Nothing)
            plan.Table = NameOf2(target)
            i += 1
            Dim cols As List(Of String) = Nothing
            If i < toks.Count AndAlso toks(i).IsOp("(") Then
                Dim j = Match(toks, i)
                cols = toks.GetRange(i + 1, j - i - 1).Where(Function(t) Not t.IsOp(",")).Select(Function(t) NameOf2(t)).ToList()
                i = j + 1
            End If
            Dim tcols = Columns(plan.Schema, plan.Table)
            If tcols Is Nothing Then Throw New TsqlError(208, "Invalid object name '" & plan.Table & "'.")
            If cols Is Nothing Then cols = tcols.Where(Function(c) Not c.IsIdentity AndAlso Not c.IsComputed).Select(Function(c) c.Name).ToList()
            plan.Columns = cols
            Dim rest = toks.GetRange(i, toks.Count - i)
            Dim returning As String = Nothing
            If rest.Count > 0 AndAlso rest(0).IsWord("OUTPUT") Then
                Dim e = FindTop(rest, 1, "VALUES", "SELECT", "DEFAULT", "EXEC", "EXECUTE", "WITH")
                returning = CutOutput(rest, 0, If(e < 0, rest.Count, e), plan)
            End If
            Tables.Add(New TableRef With {.Schema = plan.Schema, .Name = plan.Table})
            CollectTables(rest)
            If rest.Count > 0 AndAlso rest(0).IsWord("EXEC", "EXECUTE") Then plan.ExecSource = rest : Return plan
            If rest.Count > 0 AndAlso rest(0).IsWord("VALUES") Then
                Dim k = 1
                While k < rest.Count
                    If rest(k).IsOp("(") Then
                        Dim j = Match(rest, k)
                        Dim vals = SplitTop(rest.GetRange(k + 1, j - k - 1))
                        If vals.Count <> cols.Count Then Throw New TsqlError(If(vals.Count < cols.Count, 109, 110), "There are " & If(vals.Count < cols.Count, "more", "fewer") & " columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.", 15)
                        Dim pos = k + 1
                        For c = 0 To vals.Count - 1
                            If vals(c).Count = 1 Then
                                Dim cn = cols(c)
                                Dim ct = tcols.FirstOrDefault(Function(x) x.Name.Equals(cn, StringComparison.OrdinalIgnoreCase))
                                If ct IsNot Nothing Then rest(pos) = ConvertFor(rest(pos), ct.Type)
                            End If
                            pos += vals(c).Count + 1
                        Next
                        k = j
                    End If
                    k += 1
                End While
            End If
            ConvertLiterals(rest)
            Dim body = If(rest.Count >= 2 AndAlso rest(0).IsWord("DEFAULT") AndAlso rest(1).IsWord("VALUES"), "DEFAULT VALUES", Seq(rest))
            plan.Sql = "INSERT INTO " & If(target.Kind = TK.Name, target.Sql, Q(target.Text)) & If(body = "DEFAULT VALUES", " ", " (" & String.Join(", ", cols.Select(Function(c) Q(c))) & ") ") & body &
                If(returning Is Nothing, "", " RETURNING " & returning)
            Return plan
        End Function

        ''' <summary>Removes UPDATE/DELETE TOP (n); returns " LIMIT n" or an empty string.</summary>
        Private Function SkipTop(toks As List(Of Token), i As Integer) As String
            If i >= toks.Count OrElse Not toks(i).IsWord("TOP") Then Return ""
            Dim e = If(i + 1 < toks.Count AndAlso toks(i + 1).IsOp("("), Match(toks, i + 1) + 1, i + 2)
            Dim n = " LIMIT " & Seq(toks.GetRange(i + 1, e - i - 1))
            toks.RemoveRange(i, e - i)
            ' PERCENT is removed after n has already been taken as a row count. So UPDATE TOP (10)
            ' PERCENT limits the statement to 10 rows, not ten percent of them as on SQL Server.
            If i < toks.Count AndAlso toks(i).IsWord("PERCENT") Then toks.RemoveAt(i)
            Return n
        End Function

        ''' <summary>Removes the target table from a T-SQL FROM list; its join condition is returned for WHERE.</summary>
        Private Function CutTarget(from As List(Of Token), target As String, ByRef table As Token, ByRef als As String) As List(Of Token)
            Dim cond As New List(Of Token)
            Dim d = 0
            For k = 0 To from.Count - 1
                If from(k).IsOp("(") Then d += 1
                If from(k).IsOp(")") Then d -= 1
                If d <> 0 Then Continue For
                Dim t = from(k)
                If Not (t.Kind = TK.Name OrElse t.IsIdent) Then Continue For
                If k > 0 AndAlso Not (from(k - 1).IsOp(",") OrElse from(k - 1).IsWord("JOIN")) Then Continue For
                Dim e = k + 1
                Dim al As String = Nothing
                If e < from.Count AndAlso from(e).IsWord("AS") Then e += 1
                If e < from.Count AndAlso (from(e).IsIdent OrElse (from(e).Kind = TK.Name AndAlso from(e).Parts.Length = 1)) Then al = NameOf2(from(e)) : e += 1
                If Not (NameOf2(t).Equals(target, StringComparison.OrdinalIgnoreCase) OrElse (al IsNot Nothing AndAlso al.Equals(target, StringComparison.OrdinalIgnoreCase))) Then Continue For
                table = t : als = al
                If e < from.Count AndAlso from(e).IsWord("WITH") AndAlso e + 1 < from.Count AndAlso from(e + 1).IsOp("(") Then from.RemoveRange(e, Match(from, e + 1) + 1 - e)
                Dim js = k
                While js > 0 AndAlso from(js - 1).IsWord("JOIN", "INNER", "LEFT", "RIGHT", "OUTER", "FULL", "CROSS")
                    js -= 1
                End While
                If js > 0 AndAlso from(js - 1).IsOp(",") Then js -= 1
                If js < k Then
                    Dim ce = e
                    If e < from.Count AndAlso from(e).IsWord("ON") Then
                        ce = FindTop(from, e + 1, "JOIN", "INNER", "LEFT", "RIGHT", "CROSS", "FULL", "WHERE")
                        If ce < 0 Then ce = from.Count
                        cond.AddRange(from.GetRange(e + 1, ce - e - 1))
                    End If
                    from.RemoveRange(js, ce - js)
                Else
                    from.RemoveRange(k, e - k)
                    If from.Count > 0 AndAlso from(0).IsOp(",") Then
                        from.RemoveAt(0)
                    Else
                        Dim jw = 0
                        While jw < from.Count AndAlso from(jw).IsWord("JOIN", "INNER", "LEFT", "RIGHT", "OUTER", "FULL", "CROSS")
                            jw += 1
                        End While
                        from.RemoveRange(0, jw)
                        Dim onAt = FindTop(from, 0, "ON")
                        Dim nextJoin = FindTop(from, 0, "JOIN", "INNER", "LEFT", "RIGHT", "CROSS", "FULL")
                        If onAt >= 0 AndAlso (nextJoin < 0 OrElse onAt < nextJoin) Then
                            Dim ce = If(nextJoin < 0, from.Count, nextJoin)
                            cond.AddRange(from.GetRange(onAt + 1, ce - onAt - 1))
                            from.RemoveRange(onAt, ce - onAt)
                        End If
                    End If
                End If
                Return cond
            Next
            Return Nothing
        End Function

        Public Function Update(toks0 As List(Of Token)) As DmlPlan
            Dim toks = ResolveNames(toks0)
            Dim limit = SkipTop(toks, 1)
            Dim plan As New DmlPlan
            Dim target = toks(1)
            Dim setAt = FindTop(toks, 2, "SET")
            If setAt < 0 Then Throw New TsqlError(102, "Incorrect syntax near '" & target.Text & "'.", 15)
            CollectTables(toks)
            ConvertLiterals(toks)
            Dim returning As String = Nothing
            Dim outAt = FindTop(toks, setAt, "OUTPUT")
            If outAt >= 0 Then
                Dim e = FindTop(toks, outAt + 1, "FROM", "WHERE")
                returning = CutOutput(toks, outAt, If(e < 0, toks.Count, e), plan)
            End If
            Dim fromAt = FindTop(toks, setAt, "FROM")
            Dim whereAt = FindTop(toks, setAt, "WHERE")
            Dim setEnd = If(fromAt >= 0, fromAt, If(whereAt >= 0, whereAt, toks.Count))
            Dim sets As New List(Of String)
            For Each a In SplitTop(toks.GetRange(setAt + 1, setEnd - setAt - 1))
                If a.Count >= 3 AndAlso a(0).Kind = TK.Var AndAlso a(1).IsOp("=") Then Throw New TsqlError(50000, "The stand-in does not run UPDATE ... SET @variable = ...")
                Dim col = Q(NameOf2(a(0)))
                Dim op = a(1).Text
                Dim rhs = Seq(a.GetRange(2, a.Count - 2))
                If op = "+=" Then rhs = "tsql_add(" & col & ", " & rhs & ")"
                ' Only +=, -=, *= and /= combine with the column's old value. Any other operator
                ' in this position, such as %= or &=, sets the column to the right-hand side as
                ' written. SQL Server would apply the compound operator to the old value.
                If op = "-=" OrElse op = "*=" OrElse op = "/=" Then rhs = col & " " & op(0) & " (" & rhs & ")"
                sets.Add(col & " = " & rhs)
            Next
            Dim where As List(Of Token) = If(whereAt >= 0, toks.GetRange(whereAt + 1, toks.Count - whereAt - 1), New List(Of Token))
            Dim tableTok = target
            Dim als As String = Nothing
            Dim fromSql = ""
            If fromAt >= 0 Then
                Dim from = toks.GetRange(fromAt + 1, If(whereAt >= 0, whereAt, toks.Count) - fromAt - 1)
                Dim cond = CutTarget(from, NameOf2(target), tableTok, als)
                If cond IsNot Nothing AndAlso cond.Count > 0 Then
                    Dim w As New List(Of Token) From {New Token(TK.Op, "(")}
                    w.AddRange(cond) : w.Add(New Token(TK.Op, ")"))
                    If where.Count > 0 Then
                        w.Add(New Token(TK.Word, "AND")) : w.Add(New Token(TK.Op, "("))
                        w.AddRange(where) : w.Add(New Token(TK.Op, ")"))
                    End If
                    where = w
                End If
                If from.Count > 0 Then fromSql = " FROM " & Seq(from)
            End If
            plan.Schema = If(tableTok.Kind = TK.Name, tableTok.Schema, Nothing)
            plan.Table = NameOf2(tableTok)
            Dim whereSql = If(where.Count > 0, " WHERE " & Seq(where), "")
            ' The TOP limit is applied only when the UPDATE has no FROM clause. With a FROM clause
            ' the limit is dropped and every matching row is updated, whereas SQL Server would
            ' still stop at n rows.
            If limit <> "" AndAlso fromSql = "" Then whereSql = " WHERE rowid IN (SELECT rowid FROM " & TokSql(tableTok) & whereSql & limit & ")"
            plan.Sql = "UPDATE " & TokSql(tableTok) & If(als Is Nothing, "", " AS " & Q(als)) & " SET " & String.Join(", ", sets) & fromSql &
                whereSql & If(returning Is Nothing, "", " RETURNING " & returning)
            Return plan
        End Function

        Public Function Delete(toks0 As List(Of Token)) As DmlPlan
            Dim toks = ResolveNames(toks0)
            Dim limit = SkipTop(toks, 1)
            Dim plan As New DmlPlan
            Dim i = 1
            If i < toks.Count AndAlso toks(i).IsWord("FROM") Then i += 1
            Dim target = toks(i)
            CollectTables(toks)
            ConvertLiterals(toks)
            Dim returning As String = Nothing
            Dim outAt = FindTop(toks, i + 1, "OUTPUT")
            If outAt >= 0 Then
                Dim e = FindTop(toks, outAt + 1, "FROM", "WHERE")
                returning = CutOutput(toks, outAt, If(e < 0, toks.Count, e), plan)
            End If
            Dim fromAt = FindTop(toks, i + 1, "FROM")
            Dim tableTok = target
            If fromAt >= 0 Then
                Dim from = toks.GetRange(fromAt + 1, toks.Count - fromAt - 1)
                Dim qual = NameOf2(target)
                Dim whereAt = FindTop(from, 0, "WHERE")
                Dim fromOnly = If(whereAt >= 0, from.GetRange(0, whereAt), from)
                Dim als As String = Nothing
                CutTarget(New List(Of Token)(fromOnly), qual, tableTok, als)
                plan.Sql = "DELETE FROM " & TokSql(tableTok) & " WHERE rowid IN (SELECT " & Q(qual) & ".rowid FROM " & Seq(from) & limit & ")"
            Else
                Dim rest = toks.GetRange(i + 1, toks.Count - i - 1)
                plan.Sql = "DELETE FROM " & TokSql(tableTok) & If(limit = "", " " & Seq(rest), " WHERE rowid IN (SELECT rowid FROM " & TokSql(tableTok) & " " & Seq(rest) & limit & ")")
            End If
            If returning IsNot Nothing Then plan.Sql &= " RETURNING " & returning
            plan.Schema = If(tableTok.Kind = TK.Name, tableTok.Schema, Nothing)
            plan.Table = NameOf2(tableTok)
            Return plan
        End Function
    End Class

End Namespace
