' Maps report prompt rows between SQL text and CLS_ReportQuestionInfo objects, with every
' statement built by string concatenation and run through SqlHelper or SQLDisconectedSchema. The
' constructor takes the connection string from the global config. GetVariable(Id) fetches one row
' and hands it to GetVariable(DataRow), which FindBy also uses for each row it returns. FindBy
' turns the non-default properties of a sample object into a WHERE clause. Insert, Update and
' Delete each append a trailing SELECT so that ExecuteScalar returns either the new identity or
' the affected row count.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA

Namespace eBOOK.DataLayer
    ''' <summary>
    ''' Data access for the rows of minetra_report_field, the prompts a report asks before it runs.
    ''' Every query runs against ConnectionString.
    ''' </summary>
    Public Class CLS_ReportQuestionDAL

        ''' <summary>
        ''' The constructor leaves this unset when the global config or its SystemConnectionString
        ''' is missing, so a caller must assign it before running any query.
        ''' </summary>
        Property ConnectionString As String

        Public Sub New()
            ' The Is Nothing test comes first so that AndAlso stops before SystemConnectionString
            ' is read from a null CONFIG.
            If Not Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG Is Nothing AndAlso
               Not [String].IsNullOrEmpty(Global.LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End Sub

        ''' <summary>
        ''' An Id of zero or less returns Nothing without querying. A positive Id with no matching
        ''' row throws instead. For example, 0 gives Nothing, while 7 with no row raises "Error al
        ''' obtener el valor".
        ''' </summary>
        Public Function GetVariable(ByVal Id As Integer) As CLS_ReportQuestionInfo
            Dim cfg As CLS_ReportQuestionInfo = Nothing

            If Id > 0 Then
                Dim dTable As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM minetra_report_field WHERE Id=" & Id, ConnectionString)

                If Not dTable Is Nothing AndAlso dTable.Rows.Count > 0 Then
                    Dim dRow As DataRow = dTable.Rows.Item(0)

                    ' Only the first returned row is mapped.
                    cfg = GetVariable(dRow)
                Else
                    Throw New Exception("Error al obtener el valor")
                End If
            End If

            Return cfg
        End Function

        ''' <summary>
        ''' Text columns read through ToString().Trim() come back as an empty string when the column
        ''' is DBNull, because DBNull.ToString() yields "". Guarded columns keep whatever value the
        ''' new object starts with when the column is null.
        ''' </summary>
        Public Function GetVariable(ByVal Row As DataRow) As CLS_ReportQuestionInfo
            Dim cfg As New CLS_ReportQuestionInfo

            With cfg
                .FieldName = Row("FIELD_NAME").ToString().Trim()
                .CompareOperator = Row("COMPARE_OPERATOR").ToString().Trim()
                .FilterPrompt = Row("FILTER_PROMPT").ToString().Trim()
                .DefaultValue = Row("DEFAULT_VALUE").ToString().Trim()

                If Not IsDBNull(Row("ID")) Then
                    .Id = Row("ID")
                End If
                If Not IsDBNull(Row("REPORT_ID")) Then
                    .ReportId = Row("REPORT_ID")
                End If
                If Not IsDBNull(Row("HELP_ID")) Then
                    .HelpId = Row("HELP_ID")
                End If
                ' FIELD_TABLE, FIELD_TYPE and FIELD_ALIAS are assigned straight from the column
                ' value. They are untrimmed and have no DBNull check, unlike the text columns
                ' above.
                .FieldTable = Row("FIELD_TABLE")
                .FieldType = Row("FIELD_TYPE")
                .FilterName = Row("FIELD_ALIAS")
                If Not IsDBNull(Row("READ_ONLY")) Then
                    .SoloLectura = Row("READ_ONLY")
                End If
                If Not IsDBNull(Row("IS_REQUIRED")) Then
                    .Obligatorio = Row("IS_REQUIRED")
                End If
                If Not IsDBNull(Row("EVARIABLE")) Then
                    .EnvironmentVariable = Row("EVARIABLE")
                End If
                ' PARENT_FIELD uses the ToString().Trim() form, so a null parent becomes an empty
                ' string.
                .FiltroPadre = Row("PARENT_FIELD").ToString().Trim()
                If Not IsDBNull(Row("M_HELP")) Then .AyudaMultiple = Row("M_HELP")
            End With

            Return cfg
        End Function

        ''' <summary>
        ''' The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so the scalar is the identity
        ''' of the new row, converted to Integer. The column list and the values list must stay in
        ''' the same order; note that FIELD_ALIAS receives FilterName. Booleans become 1 or 0
        ''' through IIf. ReportId, HelpId and EnvironmentVariable are concatenated bare.
        ''' </summary>
        Public Function Insert(ByVal ReportQuestionInfo As CLS_ReportQuestionInfo) As Integer
            Dim Id As Integer = SqlHelper.ExecuteScalar("INSERT INTO minetra_report_field " & " (FIELD_ALIAS" & "," & "FILTER_PROMPT" & "," & "FIELD_TYPE" & "," & "FIELD_TABLE" & "," & "FIELD_NAME" & "," & "COMPARE_OPERATOR" & "," & "DEFAULT_VALUE" & "," & "REPORT_ID" & "," & "HELP_ID" & "," & "EVARIABLE" & "," & "IS_REQUIRED" & "," & "READ_ONLY" & "," & "PARENT_FIELD" & "," & "M_HELP" & ") " & " VALUES (" & Quoted(ReportQuestionInfo.FilterName) & "," & Quoted(ReportQuestionInfo.FilterPrompt) & "," & Quoted(ReportQuestionInfo.FieldType) & "," & Quoted(ReportQuestionInfo.FieldTable) & "," & Quoted(ReportQuestionInfo.FieldName) & "," & Quoted(ReportQuestionInfo.CompareOperator) & "," & Quoted(ReportQuestionInfo.DefaultValue) & "," & ReportQuestionInfo.ReportId & "," & ReportQuestionInfo.HelpId & "," & ReportQuestionInfo.EnvironmentVariable & "," & IIf(ReportQuestionInfo.Obligatorio, 1, 0) & "," & IIf(ReportQuestionInfo.SoloLectura, 1, 0) & "," & Quoted(ReportQuestionInfo.FiltroPadre) & "," & IIf(ReportQuestionInfo.AyudaMultiple, 1, 0) & ") SELECT SCOPE_IDENTITY()", ConnectionString)

            Return Id
        End Function

        Public Function Update(ByVal ReportQuestionInfo As CLS_ReportQuestionInfo) As Integer
            Dim Id As Integer = Global.LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar("UPDATE minetra_report_field SET FIELD_ALIAS=" & Quoted(ReportQuestionInfo.FilterName) & "," & "FILTER_PROMPT=" & Quoted(ReportQuestionInfo.FilterPrompt) & "," & "FIELD_TYPE=" & Quoted(ReportQuestionInfo.FieldType) & "," & "FIELD_TABLE=" & Quoted(ReportQuestionInfo.FieldTable) & "," & "FIELD_NAME=" & Quoted(ReportQuestionInfo.FieldName) & "," & "COMPARE_OPERATOR=" & Quoted(ReportQuestionInfo.CompareOperator) & "," & "DEFAULT_VALUE=" & Quoted(ReportQuestionInfo.DefaultValue) & "," & "REPORT_ID=" & ReportQuestionInfo.ReportId & "," & "HELP_ID=" & ReportQuestionInfo.HelpId & "," & "EVARIABLE=" & ReportQuestionInfo.EnvironmentVariable & "," & "IS_REQUIRED=" & IIf(ReportQuestionInfo.Obligatorio, 1, 0) & "," & "READ_ONLY=" & IIf(ReportQuestionInfo.SoloLectura, 1, 0) & "," & "PARENT_FIELD=" & Quoted(ReportQuestionInfo.FiltroPadre) & "," & "M_HELP=" & IIf(ReportQuestionInfo.AyudaMultiple, "1", "0") & " WHERE ID=" & ReportQuestionInfo.Id & " SELECT @@ROWCOUNT", ConnectionString)

            Return Id
        End Function

        ''' <summary>
        ''' Returns the ID and NAME of every minetra_simple_help row, with no filter.
        ''' </summary>
        Public Function GetSimpleHelpQuestionTable() As DataTable
            Dim query As String = "SELECT ID,NAME FROM minetra_simple_help"

            Return SqlHelper.ExecuteDatatable(query, ConnectionString)
        End Function

        Public Function Delete(ByVal Id As Integer) As Integer
            Dim _Id As Integer = Global.LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(String.Format("DELETE minetra_report_field WHERE Id={0}; SELECT @@ROWCOUNT", Id), ConnectionString)

            Return _Id
        End Function

        ''' <summary>
        ''' Only properties that differ from a freshly constructed CLS_ReportQuestionInfo become
        ''' filters, so a value equal to its default can never be searched for. A null argument
        ''' throws. A sample with nothing changed returns Nothing. Otherwise the result is a list,
        ''' which may be empty.
        ''' </summary>
        Public Function FindBy(ByVal Variable As CLS_ReportQuestionInfo) As List(Of CLS_ReportQuestionInfo)
            Dim criteria As String
            Dim dTable As DataTable
            Dim cfg As List(Of CLS_ReportQuestionInfo) = Nothing
            Dim x As CLS_ReportQuestionInfo
            Dim y As CLS_ReportQuestionInfo

            Try
                If Not Variable Is Nothing Then
                    criteria = String.Empty

                    ' y is the baseline of default values that every property of x is compared
                    ' against.
                    y = New CLS_ReportQuestionInfo
                    x = Variable

                    ' The third argument makes the comparison ignore case. The LIKE pattern with %
                    ' on both sides matches substrings: FieldName "fecha" adds " AND FIELD_NAME
                    ' LIKE '%fecha%'".
                    If String.Compare(x.FieldName, y.FieldName, True) <> 0 Then
                        If criteria = String.Empty Then
                            criteria &= " AND FIELD_NAME LIKE '%" & EscapeLiteral(x.FieldName) & "%'"
                        Else
                            criteria &= " OR FIELD_NAME LIKE '%" & EscapeLiteral(x.FieldName) & "%'"
                        End If
                    End If

                    If String.Compare(x.CompareOperator, y.CompareOperator, True) <> 0 Then
                        If criteria = String.Empty Then
                            criteria &= " AND COMPARE_OPERATOR='" & EscapeLiteral(x.CompareOperator) & "'"
                        Else
                            criteria &= " AND COMPARE_OPERATOR='" & EscapeLiteral(x.CompareOperator) & "'"
                        End If
                    End If

                    If String.Compare(x.DefaultValue, y.DefaultValue, True) <> 0 Then
                        If criteria = String.Empty Then
                            criteria &= " AND DEFAULT_VALUE='" & EscapeLiteral(x.DefaultValue) & "'"
                        Else
                            criteria &= " AND DEFAULT_VALUE='" & EscapeLiteral(x.DefaultValue) & "'"
                        End If
                    End If

                    If String.Compare(x.FilterPrompt, y.FilterPrompt, True) <> 0 Then
                        If criteria = String.Empty Then
                            criteria &= " AND FILTER_PROMPT='" & EscapeLiteral(x.FilterPrompt) & "'"
                        Else
                            criteria &= " AND FILTER_PROMPT='" & EscapeLiteral(x.FilterPrompt) & "'"
                        End If
                    End If

                    ' Numeric properties compare by value. A HelpId equal to the default value is
                    ' therefore indistinguishable from an unset one.
                    If x.HelpId <> y.HelpId Then
                        If criteria = String.Empty Then
                            criteria &= " AND HELP_ID=" & x.HelpId
                        Else
                            criteria &= " AND HELP_ID=" & x.HelpId
                        End If
                    End If

                    If x.Id <> y.Id Then
                        If criteria = String.Empty Then
                            criteria &= " AND ID=" & x.Id
                        Else
                            criteria &= " AND ID=" & x.Id
                        End If
                    End If

                    If x.ReportId <> y.ReportId Then
                        If criteria.Trim() = String.Empty Then
                            criteria &= " AND REPORT_ID=" & x.ReportId
                        Else
                            criteria &= " AND REPORT_ID=" & x.ReportId
                        End If
                    End If

                    ' FIELD_TABLE is matched as a substring, the same way as FIELD_NAME.
                    If String.Compare(x.FieldTable, y.FieldTable, True) <> 0 Then
                        If criteria = String.Empty Then
                            criteria &= " AND FIELD_TABLE LIKE '%" & EscapeLiteral(x.FieldTable) & "%'"
                        Else
                            criteria &= " AND FIELD_TABLE LIKE '%" & EscapeLiteral(x.FieldTable) & "%'"
                        End If
                    End If

                    ' The branches differ: when no earlier property produced a clause, FIELD_TYPE
                    ' is matched with LIKE '%…%', and otherwise with equality. For example,
                    ' FieldType "int" alone also matches "bigint", but with ReportId 5 set it
                    ' matches only "int".
                    If String.Compare(x.FieldType, y.FieldType, True) <> 0 Then
                        If criteria = String.Empty Then
                            criteria &= " AND FIELD_TYPE LIKE '%" & EscapeLiteral(x.FieldType) & "%'"
                        Else
                            criteria &= " AND FIELD_TYPE ='" & EscapeLiteral(x.FieldType) & "'"
                        End If
                    End If

                    If String.Compare(x.FilterName, y.FilterName, True) <> 0 Then
                        If criteria.Trim() = String.Empty Then
                            criteria &= " AND FIELD_ALIAS='" & EscapeLiteral(x.FilterName) & "'"
                        Else
                            criteria &= " AND FIELD_ALIAS='" & EscapeLiteral(x.FilterName) & "'"
                        End If
                    End If

                    ' Trim is used so that a criteria string holding only spaces counts as empty.
                    If criteria.Trim() <> String.Empty Then
                        ' The WHERE 1=1 prefix lets every clause start with AND. For example,
                        ' ReportId 5 alone gives "SELECT * From minetra_report_field WHERE 1=1 AND
                        ' REPORT_ID=5".
                        criteria = " WHERE 1=1" & criteria

                        dTable = SqlHelper.ExecuteDatatable("SELECT * From minetra_report_field" & criteria, ConnectionString)

                        Dim lCfgs As New List(Of CLS_ReportQuestionInfo)

                        If Not dTable Is Nothing Then
                            If dTable.Rows.Count > 0 Then
                                For Each dRow As DataRow In dTable.Rows
                                    ' Rows whose ID is null are left out of the result.
                                    If Not IsDBNull(dRow("ID")) Then
                                        lCfgs.Add(GetVariable(dRow))
                                    End If
                                Next
                            End If
                        End If

                        ' When the query matches nothing, the caller receives an empty list rather
                        ' than Nothing.
                        cfg = lCfgs
                    Else
                        ' With no filter built, cfg stays Nothing. The caller then gets Nothing
                        ' instead of every row.
                        x = Nothing
                    End If
                Else
                    Throw New Exception("Se necesita la información del usuario")
                End If
            Catch ex As Exception
                ' The message is written to the console and the exception is rethrown, so the
                ' caller still sees the failure.
                System.Console.WriteLine("No se pudo encontrar: " & ex.Message)
                Throw ex
            End Try

            Return cfg
        End Function

        ''' <summary>
        ''' Doubles each single quote so the value stays inside a SQL string literal. For example,
        ''' it's becomes it''s. Nothing is returned unchanged.
        ''' </summary>
        ''' <summary>A text value as a quoted SQL literal (Funciones.sqlEscape adds no quotes).</summary>
        Private Shared Function Quoted(ByVal value As Object) As String
            ' Every text column in Insert and Update passes through here, so the quoting for those
            ' statements lives in this one place.
            Return "'" & Funciones.sqlEscape(value) & "'"
        End Function

        ''' <summary>
        ''' FindBy escapes its filter values here. Only quotes are doubled, so % and _ inside a
        ''' value still act as LIKE wildcards; for example, "a_b" also matches "axb".
        ''' </summary>
        Private Shared Function EscapeLiteral(ByVal value As String) As String
            If value Is Nothing Then Return value
            Return value.Replace("'", "''")
        End Function
    End Class
End Namespace
