' Stand-in for Microsoft SQL Server: the T-SQL tokenizer and the parser that cuts a batch into
' statements and control-flow blocks (IF/ELSE, WHILE, BEGIN...END, TRY...CATCH).
Imports System.Collections.Generic
Imports System.Text

Namespace SqlServerStandIn

    Friend Enum TK
        Word    ' identifier or keyword, also #temp
        QIdent  ' [x] or "x"
        Str     ' 'x' (N'x' sets IsN)
        Num
        Var     ' @x, @@x
        Op
        Name    ' a resolved (multi-part) name; Sql holds its SQLite text
        Raw     ' translated text (function call, parenthesised group); Sql holds it
    End Enum

    Friend Class Token
        Public Kind As TK
        Public Text As String
        Public Pos As Integer
        Public EndPos As Integer
        Public IsN As Boolean
        Public Sql As String
        ''' <summary>Name: its parts as written (without dbo/database); Raw group: the tokens inside.</summary>
        Public Parts As String()
        Public Schema As String
        Public Inner As List(Of Token)

        Public Sub New(kind As TK, text As String, Optional pos As Integer = 0, Optional endPos As Integer = 0)
            Me.Kind = kind : Me.Text = text : Me.Pos = pos : Me.EndPos = endPos
        End Sub

        Public Function IsWord(w As String) As Boolean
            Return Kind = TK.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
        End Function
        Public Function IsWord(ParamArray ws As String()) As Boolean
            If Kind <> TK.Word Then Return False
            For Each w In ws
                If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function
        Public Function IsOp(o As String) As Boolean
            Return Kind = TK.Op AndAlso Text = o
        End Function
        Public ReadOnly Property U As String
            Get
                Return If(Kind = TK.Word, Text.ToUpperInvariant(), "")
            End Get
        End Property
        ''' <summary>A plain or bracketed identifier.</summary>
        Public ReadOnly Property IsIdent As Boolean
            Get
                Return Kind = TK.QIdent OrElse (Kind = TK.Word AndAlso Not Keywords.Contains(Text))
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return If(Sql, Text)
        End Function

        Public Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "JOIN", "WHEN", "THEN", "ELSE", "END", "CASE", "AS", "IS",
            "IN", "LIKE", "BETWEEN", "SET", "VALUES", "BY", "ORDER", "GROUP", "HAVING", "UNION", "ALL", "DISTINCT", "TOP",
            "INTO", "RETURN", "EXISTS", "ESCAPE", "COLLATE", "INNER", "LEFT", "RIGHT", "OUTER", "CROSS", "FULL", "UPDATE",
            "DELETE", "INSERT", "LIMIT", "ASC", "DESC", "WITH", "OUTPUT", "PRINT", "IF", "WHILE", "DECLARE", "BEGIN",
            "EXEC", "EXECUTE", "CREATE", "ALTER", "DROP", "TABLE", "EXCEPT", "INTERSECT", "OVER", "PARTITION", "USE",
            "RETURNING", "OPTION", "APPLY", "PERCENT", "TIES", "DEFAULT", "PRIMARY", "KEY", "REFERENCES", "FOREIGN",
            "CONSTRAINT", "IDENTITY", "UNIQUE", "CHECK", "NULL", "FOR", "OFFSET", "FETCH", "NEXT", "ROWS", "ONLY"}
    End Class

    Friend Module Tokenizer
        Public Function Tokenize(sql As String) As List(Of Token)
            Dim list As New List(Of Token)
            Dim i = 0, n = sql.Length
            While i < n
                Dim c = sql(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                    While i < n AndAlso sql(i) <> vbLf(0) : i += 1 : End While
                ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                    Dim depth = 0
                    Do
                        If i + 1 < n AndAlso sql(i) = "/"c AndAlso sql(i + 1) = "*"c Then
                            depth += 1 : i += 2
                        ElseIf i + 1 < n AndAlso sql(i) = "*"c AndAlso sql(i + 1) = "/"c Then
                            depth -= 1 : i += 2
                        Else
                            i += 1
                        End If
                    Loop While depth > 0 AndAlso i < n
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                    Dim start = i
                    Dim isN = c <> "'"c
                    If isN Then i += 1
                    i += 1
                    Dim sb As New StringBuilder
                    While True
                        If i >= n Then Throw New TsqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                        If sql(i) = "'"c Then
                            If i + 1 < n AndAlso sql(i + 1) = "'"c Then
                                sb.Append("'"c) : i += 2
                            Else
                                i += 1 : Exit While
                            End If
                        Else
                            sb.Append(sql(i)) : i += 1
                        End If
                    End While
                    list.Add(New Token(TK.Str, sb.ToString(), start, i) With {.IsN = isN})
                ElseIf c = "["c OrElse c = """"c Then
                    Dim close = If(c = "["c, "]"c, """"c)
                    Dim start = i
                    i += 1
                    Dim sb As New StringBuilder
                    While True
                        If i >= n Then Throw New TsqlError(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                        If sql(i) = close Then
                            If i + 1 < n AndAlso sql(i + 1) = close Then
                                sb.Append(close) : i += 2
                            Else
                                i += 1 : Exit While
                            End If
                        Else
                            sb.Append(sql(i)) : i += 1
                        End If
                    End While
                    list.Add(New Token(TK.QIdent, sb.ToString(), start, i))
                ElseIf c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                    Dim start = i
                    i += 2
                    While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                    list.Add(New Token(TK.Num, sql.Substring(start, i - start), start, i))
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                    Dim start = i
                    While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                    If i + 1 < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso (Char.IsDigit(sql(i + 1)) OrElse ((sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) AndAlso i + 2 < n AndAlso Char.IsDigit(sql(i + 2)))) Then
                        i += 2
                        While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                    End If
                    list.Add(New Token(TK.Num, sql.Substring(start, i - start), start, i))
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "@"c Then
                    Dim start = i
                    i += 1
                    While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "@"c OrElse sql(i) = "$"c) : i += 1 : End While
                    Dim w = sql.Substring(start, i - start)
                    list.Add(New Token(If(c = "@"c, TK.Var, TK.Word), w, start, i))
                Else
                    Dim start = i
                    Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                    If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "!<" OrElse two = "!>" OrElse
                       two = "+=" OrElse two = "-=" OrElse two = "*=" OrElse two = "/=" OrElse two = "||" OrElse two = "::" Then
                        i += 2
                        list.Add(New Token(TK.Op, two, start, i))
                    Else
                        i += 1
                        list.Add(New Token(TK.Op, c.ToString(), start, i))
                    End If
                End If
            End While
            Return list
        End Function
    End Module

    ''' <summary>One statement of a batch: a plain statement (SQL), or IF/WHILE/BLOCK/TRY with children.</summary>
    Friend Class Stmt
        Public Kind As String = "SQL"
        Public Toks As List(Of Token)
        Public Body As Stmt
        Public ElseBody As Stmt
        Public Items As List(Of Stmt)
        Public CatchItems As List(Of Stmt)
        Public Source As String
    End Class

    Friend Class BatchParser
        Private ReadOnly toks As List(Of Token)
        Private ReadOnly source As String
        Private pos As Integer

        Private Shared ReadOnly StartWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "DECLARE", "IF", "WHILE", "BEGIN", "RETURN", "PRINT", "EXEC",
            "EXECUTE", "CREATE", "ALTER", "DROP", "RAISERROR", "THROW", "TRUNCATE", "USE", "BREAK", "CONTINUE", "COMMIT",
            "ROLLBACK", "SAVE", "OPEN", "FETCH", "CLOSE", "DEALLOCATE", "MERGE", "BACKUP", "RESTORE", "GRANT", "REVOKE",
            "DENY", "WAITFOR", "GOTO", "DBCC", "CHECKPOINT", "RECONFIGURE"}

        Public Sub New(sql As String)
            source = sql
            toks = Tokenize(sql)
        End Sub

        Public Shared Function Parse(sql As String) As List(Of Stmt)
            Dim p As New BatchParser(sql)
            Dim list As New List(Of Stmt)
            While True
                Dim s = p.ParseStmt()
                If s Is Nothing Then
                    If p.pos < p.toks.Count Then Throw New TsqlError(156, "Incorrect syntax near the keyword '" & p.toks(p.pos).Text & "'.", 15)
                    Exit While
                End If
                list.Add(s)
            End While
            Return list
        End Function

        Private Function Peek(Optional k As Integer = 0) As Token
            Return If(pos + k < toks.Count, toks(pos + k), Nothing)
        End Function

        Private Function PeekIs(k As Integer, ParamArray ws As String()) As Boolean
            Dim t = Peek(k)
            Return t IsNot Nothing AndAlso t.IsWord(ws)
        End Function

        Private Function Slice(a As Integer, b As Integer) As List(Of Token)
            Return toks.GetRange(a, b - a)
        End Function

        ''' <summary>Next statement, or Nothing at the end of the batch or before END/ELSE.</summary>
        Private Function ParseStmt() As Stmt
            While Peek() IsNot Nothing AndAlso Peek().IsOp(";") : pos += 1 : End While
            Dim t = Peek()
            If t Is Nothing Then Return Nothing
            ' labels (name:) are skipped
            If t.Kind = TK.Word AndAlso Peek(1) IsNot Nothing AndAlso Peek(1).IsOp(":") AndAlso Not StartWords.Contains(t.Text) Then pos += 2 : Return ParseStmt()
            Select Case t.U
                Case "END", "ELSE" : Return Nothing
                Case "BEGIN"
                    If PeekIs(1, "TRAN", "TRANSACTION", "DISTRIBUTED") Then
                        Dim a = pos
                        pos += 2
                        If PeekIs(0, "TRAN", "TRANSACTION") Then pos += 1
                        If Peek() IsNot Nothing AndAlso (Peek().Kind = TK.Var OrElse (Peek().IsIdent AndAlso Not StartWords.Contains(Peek().Text))) Then pos += 1
                        Return New Stmt With {.Toks = Slice(a, pos)}
                    End If
                    If PeekIs(1, "TRY") Then
                        pos += 2
                        Dim s As New Stmt With {.Kind = "TRY", .Items = ParseUntilEnd()}
                        Expect("END") : Expect("TRY") : Expect("BEGIN") : Expect("CATCH")
                        s.CatchItems = ParseUntilEnd()
                        Expect("END") : Expect("CATCH")
                        Return s
                    End If
                    pos += 1
                    Dim blk As New Stmt With {.Kind = "BLOCK", .Items = ParseUntilEnd()}
                    Expect("END")
                    Return blk
                Case "IF", "WHILE"
                    pos += 1
                    Dim a = pos
                    pos = ScanEnd(pos, t.U)
                    If pos = a Then Throw New TsqlError(102, "Incorrect syntax near '" & t.Text & "'.", 15)
                    Dim s As New Stmt With {.Kind = t.U, .Toks = Slice(a, pos)}
                    s.Body = ParseStmt()
                    If s.Body Is Nothing Then Throw New TsqlError(102, "Incorrect syntax near '" & t.Text & "'.", 15)
                    If t.U = "IF" Then
                        While Peek() IsNot Nothing AndAlso Peek().IsOp(";") : pos += 1 : End While
                        If PeekIs(0, "ELSE") Then
                            pos += 1
                            s.ElseBody = ParseStmt()
                        End If
                    End If
                    Return s
                Case "CREATE", "ALTER"
                    Dim k = 1
                    If PeekIs(1, "OR") AndAlso PeekIs(2, "ALTER") Then k = 3
                    ' A CREATE or ALTER of a procedure, function, trigger or view is accepted
                    ' anywhere in the batch and takes every token after it as its body. SQL Server
                    ' instead raises error 111 unless it is the first statement of the batch.
                    If PeekIs(k, "PROC", "PROCEDURE", "FUNCTION", "TRIGGER", "VIEW") Then
                        Dim a = pos
                        pos = toks.Count
                        Return New Stmt With {.Toks = Slice(a, pos), .Source = source.Substring(toks(a).Pos)}
                    End If
                Case "COMMIT", "ROLLBACK", "SAVE"
                    Dim a = pos
                    pos += 1
                    If PeekIs(0, "TRAN", "TRANSACTION", "WORK") Then pos += 1
                    If Peek() IsNot Nothing AndAlso (Peek().Kind = TK.Var OrElse (Peek().IsIdent AndAlso Not StartWords.Contains(Peek().Text))) Then pos += 1
                    Return New Stmt With {.Toks = Slice(a, pos)}
            End Select
            Dim start = pos
            pos = ScanEnd(pos + 1, t.U)
            Return New Stmt With {.Toks = Slice(start, pos)}
        End Function

        Private Sub Expect(w As String)
            If Not PeekIs(0, w) Then
                Dim near = If(Peek() Is Nothing, "end of batch", Peek().Text)
                ' SQL Server's message 102 ends after the quoted text. The added "Expected ..." is
                ' only in this stub.
                Throw New TsqlError(102, "Incorrect syntax near '" & near & "'. Expected " & w & ".", 15)
            End If
            pos += 1
        End Sub

        Private Function ParseUntilEnd() As List(Of Stmt)
            Dim list As New List(Of Stmt)
            While True
                Dim s = ParseStmt()
                If s Is Nothing Then Exit While
                list.Add(s)
            End While
            If Not PeekIs(0, "END") Then Throw New TsqlError(102, "Incorrect syntax near '" & If(Peek() Is Nothing, "end of batch", Peek().Text) & "'.", 15)
            Return list
        End Function

        ''' <summary>Index just past the statement (or IF/WHILE condition) starting before i.</summary>
        Private Function ScanEnd(i As Integer, first As String) As Integer
            Dim depth = 0, caseDepth = 0
            Dim seenSet = False, seenBody = False, seenOn = False
            Dim alterDb = first = "ALTER" AndAlso i < toks.Count AndAlso toks(i).IsWord("DATABASE")
            While i < toks.Count
                Dim t = toks(i)
                If t.IsOp("(") Then
                    depth += 1
                ElseIf t.IsOp(")") Then
                    depth -= 1
                    If depth < 0 Then Return i
                ElseIf depth = 0 AndAlso t.IsOp(";") Then
                    Return i
                ElseIf depth = 0 AndAlso t.Kind = TK.Word Then
                    Dim u = t.U
                    Dim prev = If(i > 0, toks(i - 1), Nothing)
                    If u = "CASE" Then
                        caseDepth += 1
                    ElseIf u = "END" Then
                        If caseDepth = 0 Then Return i
                        caseDepth -= 1
                    ElseIf u = "ELSE" Then
                        If caseDepth = 0 Then Return i
                    ElseIf u = "ON" Then
                        seenOn = True
                    ElseIf u = "VALUES" OrElse u = "DEFAULT" Then
                        If first = "INSERT" Then seenBody = True
                    ElseIf StartWords.Contains(u) AndAlso Not (prev IsNot Nothing AndAlso prev.IsOp(".")) Then
                        Dim cont = False
                        If first = "WITH" AndAlso (u = "SELECT" OrElse u = "INSERT" OrElse u = "UPDATE" OrElse u = "DELETE" OrElse u = "MERGE") Then
                            first = u : cont = True
                        ElseIf u = "SELECT" AndAlso prev IsNot Nothing AndAlso prev.IsWord("UNION", "ALL", "EXCEPT", "INTERSECT", "FOR") Then
                            cont = True
                        ElseIf first = "INSERT" AndAlso Not seenBody AndAlso (u = "SELECT" OrElse u = "EXEC" OrElse u = "EXECUTE") Then
                            seenBody = True : cont = True
                        ElseIf first = "UPDATE" AndAlso u = "SET" AndAlso Not seenSet Then
                            seenSet = True : cont = True
                        ElseIf first = "MERGE" AndAlso (u = "UPDATE" OrElse u = "DELETE" OrElse u = "INSERT" OrElse u = "SET") Then
                            cont = True
                        ElseIf first = "ALTER" AndAlso (u = "ALTER" OrElse u = "DROP") AndAlso i + 1 < toks.Count AndAlso toks(i + 1).IsWord("COLUMN", "CONSTRAINT") Then
                            cont = True
                        ElseIf (first = "GRANT" OrElse first = "REVOKE" OrElse first = "DENY") AndAlso Not seenOn Then
                            cont = True
                        ElseIf u = "IF" AndAlso prev IsNot Nothing AndAlso prev.IsWord("TABLE", "VIEW", "PROC", "PROCEDURE", "FUNCTION", "TRIGGER", "INDEX", "DATABASE", "COLUMN", "CONSTRAINT", "TYPE", "SCHEMA") Then
                            cont = True
                        ElseIf alterDb AndAlso (u = "SET" OrElse (u = "ROLLBACK" AndAlso prev IsNot Nothing AndAlso prev.IsWord("WITH"))) Then
                            cont = True
                        End If
                        If Not cont Then Return i
                    End If
                End If
                i += 1
            End While
            Return i
        End Function
    End Class
End Namespace
