' Stand-in for Microsoft SQL Server: a derived table's column list, FROM (SELECT ...) AS P (C1, C2),
' which SQLite lacks; the subquery is renamed through a first, empty SELECT that names its columns.
Imports System.Collections.Generic
Imports System.Linq

Namespace SqlServerStandIn

    Partial Friend Class Translator

        ''' <summary>
        ''' At toks(i), an alias followed by a column list after a parenthesised SELECT (L's last
        ''' group, before an optional AS): replaces that group and adds the alias; returns the index
        ''' after the list, or -1 when toks(i) is something else.
        ''' </summary>
        Private Function DerivedColumnList(toks As List(Of Token), i As Integer, L As List(Of Token)) As Integer
            If i + 1 >= toks.Count OrElse Not toks(i + 1).IsOp("(") Then Return -1
            Dim g = L.Count - 1
            If g >= 0 AndAlso L(g).IsWord("AS") Then g -= 1
            If g < 0 OrElse L(g).Kind <> TK.Raw OrElse L(g).Inner Is Nothing OrElse L(g).Inner.Count = 0 OrElse Not L(g).Inner(0).IsWord("SELECT") Then Return -1
            Dim j = Match(toks, i + 1)
            Dim names = toks.GetRange(i + 2, j - i - 2).Where(Function(x) Not x.IsOp(",")).Select(Function(x) Q(NameText(x))).ToList()
            L(g) = New Token(TK.Raw, Nothing) With {
                .Sql = "(SELECT " & String.Join(", ", names.Select(Function(n) "NULL AS " & n)) & " WHERE 0 UNION ALL SELECT * FROM " & L(g).Sql & ")",
                .Inner = L(g).Inner}
            L.Add(toks(i))
            Return j + 1
        End Function

    End Class

End Namespace
