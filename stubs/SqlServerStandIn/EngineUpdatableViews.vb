' Stand-in for Microsoft SQL Server: updatable views. A view that reads plain columns (renamed or not)
' of one table, with the table's key among them, takes UPDATE and DELETE as SQL Server does: the
' change goes to the table's rows (here through INSTEAD OF triggers made when the view is created).
Imports System.Collections.Generic
Imports System.Linq

Namespace SqlServerStandIn

    Partial Friend Class EngineSession

        ''' <summary>The UPDATE and DELETE triggers of the view, when its query is SELECT columns FROM one table [WHERE ...].</summary>
        Private Sub CreateUpdatableViewTriggers(view As String, vq As List(Of Token))
            If vq.Count < 4 OrElse Not vq(0).IsWord("SELECT") Then Return
            Dim f = Translator.FindTop(vq, 1, "FROM")
            If f < 2 OrElse f + 1 >= vq.Count Then Return
            Dim e = NameEnd(vq, f + 1)
            If e < vq.Count AndAlso Not vq(e).IsWord("WHERE") Then Return
            Dim baseTok = NameTok(vq.GetRange(f + 1, e - f - 1))
            Dim cols = GetColumns(TSchema(baseTok), TName(baseTok))
            If cols Is Nothing Then Return
            ' (column of the view, column of the table)
            Dim map As New List(Of Tuple(Of String, ColDef))
            For Each item In Translator.SplitTop(vq.GetRange(1, f - 1))
                If item.Count = 0 OrElse Not item(0).IsIdent Then Return
                Dim viewName = item(0).Text
                If item.Count = 3 AndAlso item(1).IsWord("AS") AndAlso item(2).IsIdent Then
                    viewName = item(2).Text
                ElseIf item.Count = 2 AndAlso item(1).IsIdent Then
                    viewName = item(1).Text
                ElseIf item.Count <> 1 Then
                    Return
                End If
                Dim c = cols.FirstOrDefault(Function(x) x.Name.Equals(item(0).Text, StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Return
                map.Add(Tuple.Create(viewName, c))
            Next
            Dim key = map.FirstOrDefault(Function(m) m.Item2.Pk)
            If key Is Nothing Then Return
            Dim table = Q(TName(baseTok))
            Dim where = " WHERE " & Q(key.Item2.Name) & " = OLD." & Q(key.Item1) & "; END"
            Exec("CREATE TRIGGER " & Q(view & "__delete") & " INSTEAD OF DELETE ON " & Q(view) & " BEGIN DELETE FROM " & table & where)
            Dim sets = map.Where(Function(m) Not m.Item2.IsIdentity).Select(Function(m) Q(m.Item2.Name) & " = NEW." & Q(m.Item1))
            If sets.Any() Then Exec("CREATE TRIGGER " & Q(view & "__update") & " INSTEAD OF UPDATE ON " & Q(view) & " BEGIN UPDATE " & table & " SET " & String.Join(", ", sets) & where)
        End Sub

    End Class

End Namespace
