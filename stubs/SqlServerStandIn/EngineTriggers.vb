' Stand-in for Microsoft SQL Server's DML triggers. After an INSERT, UPDATE or DELETE on a
' table, the AFTER/FOR triggers created on it for that action run, each in a scope of its own. An
' INSERT trigger sees the new rows as the table "inserted"; the "inserted"/"deleted" rows of UPDATE
' and DELETE are not kept here. A trigger does not fire itself again while it runs. Also: DML
' through a view of one whole table (updatable view), and a catalog view named bare keeps its name
' as its alias.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace SqlServerStandIn

    ''' <summary>The triggers a DML statement fires, and the last row before an INSERT.</summary>
    Friend Class TriggerCall
        Public Triggers As New List(Of ModuleInfo)
        Public Schema As String
        Public Table As String
        Public LastRowBefore As Object
    End Class

    Partial Friend Class EngineSession

        Private ReadOnly RunningTriggers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' An INSERT, UPDATE or DELETE through a view that selects every column of one table
        ''' (CREATE VIEW v AS SELECT * FROM t) changes that table, as SQL Server's updatable views do.
        ''' </summary>
        Friend Sub ResolveUpdatableView(plan As DmlPlan)
            If plan Is Nothing OrElse String.IsNullOrEmpty(plan.Table) OrElse plan.Sql Is Nothing OrElse plan.Table.StartsWith("#") Then Return
            Dim view = FindModule(plan.Table, "V")
            If view Is Nothing Then Return
            Dim source = Regex.Match(view.Definition, "^\s*CREATE\s+VIEW\s+\S+\s+AS\s+SELECT\s+\*\s+FROM\s+([\w\[\]\.]+)\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not source.Success Then Return
            Dim baseTable = source.Groups(1).Value.Split("."c).Last().Trim("["c, "]"c)
            plan.Sql = New Regex("(?<![\w""])""?" & Regex.Escape(plan.Table) & """?(?![\w""])", RegexOptions.IgnoreCase).Replace(plan.Sql, Q(baseTable), 1)
            plan.Table = baseTable
        End Sub

        ''' <summary>Finds the triggers of the plan's table for the action (Nothing when there is none).</summary>
        Friend Function TriggersFor(verb As String, plan As DmlPlan) As TriggerCall
            If plan Is Nothing OrElse String.IsNullOrEmpty(plan.Table) OrElse plan.Table.StartsWith("#") Then Return Nothing
            Dim raw = RunQuery("SELECT id, name, definition FROM main.__tsql_objects WHERE type = 'TR' AND parent = @p COLLATE NOCASE",
                               New Dictionary(Of String, Object) From {{"@p", plan.Table}})
            Dim result As New TriggerCall With {.Schema = SchemaOf(plan.Schema, plan.Table), .Table = plan.Table}
            For Each r In raw.Rows
                Dim m As New ModuleInfo With {.Id = CLng(r(0)), .Name = CStr(r(1)), .Definition = TextOf(r(2))}
                Dim head = Regex.Match(m.Definition, "\bON\b\s+\S+\s+(?:WITH\s+\w+\s+)?(?:AFTER|FOR)\s+([\w\s,]+?)\s+AS\b", RegexOptions.IgnoreCase)
                If head.Success AndAlso Regex.IsMatch(head.Groups(1).Value, "\b" & verb & "\b", RegexOptions.IgnoreCase) AndAlso Not RunningTriggers.Contains(m.Name) Then result.Triggers.Add(m)
            Next
            If result.Triggers.Count = 0 Then Return Nothing
            If verb = "INSERT" Then result.LastRowBefore = Scalar("SELECT IFNULL(MAX(rowid), 0) FROM " & result.Schema & "." & Q(result.Table))
            Return result
        End Function

        ''' <summary>Runs the triggers found before the statement; their row counts and results are not returned.</summary>
        Friend Sub FireTriggers(fired As TriggerCall)
            If fired Is Nothing Then Return
            Dim inserted = fired.LastRowBefore IsNot Nothing
            If inserted Then
                Exec("DROP TABLE IF EXISTS temp." & Q("#inserted"))
                Exec("CREATE TEMP TABLE " & Q("#inserted") & " AS SELECT * FROM " & fired.Schema & "." & Q(fired.Table) & " WHERE rowid > @last",
                     New Dictionary(Of String, Object) From {{"@last", fired.LastRowBefore}})
            End If
            Dim savedOutput = Output
            Dim savedCount = RowCount
            Output = New List(Of ResultItem)
            Try
                For Each m In fired.Triggers
                    Dim body = Regex.Match(m.Definition, "\b(?:AFTER|FOR)\s+[\w\s,]+?\s+AS\b(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
                    If inserted Then body = Regex.Replace(body, "(?<![\w.#@\[])inserted\b", "[#inserted]", RegexOptions.IgnoreCase)
                    RunningTriggers.Add(m.Name)
                    Try
                        RunDynamic(body, New Dictionary(Of String, Variable))
                    Finally
                        RunningTriggers.Remove(m.Name)
                    End Try
                Next
            Finally
                Output = savedOutput
                RowCount = savedCount
                If inserted Then Exec("DROP TABLE IF EXISTS temp." & Q("#inserted"))
            End Try
        End Sub

    End Class
End Namespace

Namespace SqlServerStandIn

    Partial Friend Class Translator

        Private Shared ReadOnly AfterTableWords As String() = {"WHERE", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "JOIN", "ON", "ORDER", "GROUP", "HAVING", "UNION", "EXCEPT", "INTERSECT", "OPTION"}

        ''' <summary>
        ''' A catalog view named bare and without an alias (FROM sysobjects INNER JOIN sysusers
        ''' ON sysobjects.uid = sysusers.uid) keeps its own name as the alias, so its columns can be
        ''' qualified by it.
        ''' </summary>
        Private Shared Function CatalogAliased(tok As Token, toks As List(Of Token), i As Integer) As Token
            Dim nxt = If(i + 1 < toks.Count, toks(i + 1), Nothing)
            If nxt Is Nothing OrElse nxt.IsOp(")") OrElse nxt.IsOp(",") OrElse nxt.IsOp(";") OrElse nxt.IsWord(AfterTableWords) Then
                tok.Sql &= " AS " & Q(tok.Text)
            End If
            Return tok
        End Function

    End Class
End Namespace
