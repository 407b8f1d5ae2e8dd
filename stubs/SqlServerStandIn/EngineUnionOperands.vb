' Stand-in for Microsoft SQL Server: a parenthesised operand of UNION/EXCEPT/INTERSECT
' ("SELECT ... UNION (SELECT ...) ORDER BY x"), which SQLite's compound SELECT doesn't take, is read as
' SELECT * FROM (operand).
Imports System.Collections.Generic
Imports System.Linq

Namespace SqlServerStandIn

    Partial Friend Class Translator

        ''' <summary>True when the group inner, following the translated tokens L, is a SELECT operand of a set operator.</summary>
        Private Shared Function IsSetOperand(L As List(Of Token), inner As List(Of Token)) As Boolean
            If L.Count = 0 OrElse inner.Count = 0 OrElse Not inner(0).IsWord("SELECT") Then Return False
            If L.Last().IsWord("UNION", "EXCEPT", "INTERSECT") Then Return True
            Return L.Count > 1 AndAlso L.Last().IsWord("ALL") AndAlso L(L.Count - 2).IsWord("UNION")
        End Function

    End Class

End Namespace
