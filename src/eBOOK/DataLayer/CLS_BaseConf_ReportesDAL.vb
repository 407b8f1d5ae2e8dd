' Reads and writes report definitions in the BW_REPORTES table by building SQL text and running it
' through SqlHelper against the instance's ConnectionString. Insert, Update, Delete and
' DeleteLogic write rows, while the GetReport overloads, FindBy, SimpleHelpFindBy and GetId read
' them. Rows are turned into CLS_ReportInfo objects by the protected GetReport(DataRow), which the
' id lookup, name lookup and FindBy share. A report is treated as active when BW_REP_ACTIVO holds
' 'A' and inactive when it holds 'I'. Most reads return only active rows, so DeleteLogic hides a
' report from them without removing it.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Funciones


Namespace eBOOK.DataLayer

    Public Class CLS_BaseConf_ReportesDAL

#Region "Properties"
        ''' <summary>
        ''' Every query in the class passes this value to SqlHelper, so it must be set before any
        ''' method is called.
        ''' </summary>
        Public Overridable Property ConnectionString As String
#End Region

#Region "CRUD"
        ''' <summary>
        ''' Text values are passed through sqlEscape and wrapped in quotes, and numbers are added as
        ''' they are. Booleans become 1 or 0, and IsActive becomes 'A' or 'I'. The VALUES list must
        ''' keep the same order as the column list above it. For example, IsActive = False writes
        ''' 'I' into the tenth column, BW_REP_ACTIVO. The Integer result is whatever
        ''' SqlHelper.ExecuteScalar returns.
        ''' </summary>
        Public Overridable Function Insert(ByVal ReportInfo As CLS_ReportInfo) As Integer

            Dim sSql As String = "" & vbCrLf
            sSql &= "INSERT INTO BW_REPORTES" & vbCrLf
            sSql &= "(" & vbCrLf
            sSql &= "	BW_REP_NOMBRE," & vbCrLf
            sSql &= "	BW_REP_DESCRIPCION," & vbCrLf
            sSql &= "	BW_REP_TIPOREP," & vbCrLf
            sSql &= "	BW_REP_CONFIGURATION," & vbCrLf
            sSql &= "	BW_REP_BASICO," & vbCrLf
            sSql &= "	BW_REP_SQLS," & vbCrLf
            sSql &= "	BW_REP_REPORTEX," & vbCrLf
            sSql &= "	BW_REP_BW_ID," & vbCrLf
            sSql &= "	BW_REP_SP," & vbCrLf
            sSql &= "	BW_REP_ACTIVO," & vbCrLf
            sSql &= "	BW_REP_TPLGEN," & vbCrLf
            sSql &= "	BW_REP_XLS," & vbCrLf
            sSql &= "	BW_REP_XML," & vbCrLf
            sSql &= "	BW_REP_HLP_ID," & vbCrLf
            sSql &= "	BW_REP_ACTUALIZAR_CHK" & vbCrLf
            sSql &= ")" & vbCrLf
            sSql &= "VALUES" & vbCrLf
            sSql &= "(" & vbCrLf
            sSql &= "	'" & sqlEscape(ReportInfo.Name) & "'," & vbCrLf
            sSql &= "	'" & sqlEscape(ReportInfo.Description) & "'," & vbCrLf
            sSql &= "	" & ReportInfo.ReportType & "," & vbCrLf
            sSql &= "	'" & sqlEscape(ReportInfo.Configuration) & "'," & vbCrLf
            sSql &= "	" & IIf(ReportInfo.IsBasic, 1, 0) & "," & vbCrLf
            sSql &= "	'" & sqlEscape(ReportInfo.SQLStatement) & "'," & vbCrLf
            sSql &= "	" & IIf(ReportInfo.ReporteX, 1, 0) & "," & vbCrLf
            sSql &= "	" & ReportInfo.BookWorkSpaceId & "," & vbCrLf
            sSql &= "	'" & sqlEscape(ReportInfo.StoredProcedure) & "'," & vbCrLf
            sSql &= "	'" & IIf(ReportInfo.IsActive, "A", "I") & "'," & vbCrLf
            sSql &= "	" & IIf(ReportInfo.IsCommonTemplate, 1, 0) & "," & vbCrLf
            sSql &= "	" & IIf(ReportInfo.GenerateXls, 1, 0) & "," & vbCrLf
            sSql &= "	" & IIf(ReportInfo.GenerateXml, 1, 0) & "," & vbCrLf
            sSql &= "	" & ReportInfo.IdMailHelp & "," & vbCrLf
            sSql &= "	" & IIf(ReportInfo.ActualizarPorChk, 1, 0) & vbCrLf
            sSql &= ")" & vbCrLf

            Return SqlHelper.ExecuteScalar(sSql, Me.ConnectionString)

        End Function

        ''' <summary>
        ''' Uses the same value mapping as Insert, so a change to one column's encoding belongs in
        ''' both. The row is chosen only by ReportInfo.Id, and every listed column is overwritten,
        ''' including any left at its default value.
        ''' </summary>
        Public Function Update(ByVal ReportInfo As CLS_ReportInfo) As Integer

            Dim sSql As String = "" & vbCrLf
            sSql &= "UPDATE BW_REPORTES" & vbCrLf
            sSql &= "SET" & vbCrLf
            sSql &= "	BW_REP_NOMBRE = '" & sqlEscape(ReportInfo.Name) & "'," & vbCrLf
            sSql &= "	BW_REP_DESCRIPCION = '" & sqlEscape(ReportInfo.Description) & "'," & vbCrLf
            sSql &= "	BW_REP_TIPOREP = " & ReportInfo.ReportType & "," & vbCrLf
            sSql &= "	BW_REP_CONFIGURATION = '" & sqlEscape(ReportInfo.Configuration) & "'," & vbCrLf
            sSql &= "	BW_REP_BASICO = " & IIf(ReportInfo.IsBasic, 1, 0) & "," & vbCrLf
            sSql &= "	BW_REP_SQLS = '" & sqlEscape(ReportInfo.SQLStatement) & "'," & vbCrLf
            sSql &= "	BW_REP_REPORTEX = " & IIf(ReportInfo.ReporteX, 1, 0) & "," & vbCrLf
            sSql &= "	BW_REP_BW_ID = " & ReportInfo.BookWorkSpaceId & "," & vbCrLf
            sSql &= "	BW_REP_SP = '" & sqlEscape(ReportInfo.StoredProcedure) & "'," & vbCrLf
            sSql &= "	BW_REP_ACTIVO = '" & IIf(ReportInfo.IsActive, "A", "I") & "'," & vbCrLf
            sSql &= "	BW_REP_TPLGEN = " & IIf(ReportInfo.IsCommonTemplate, 1, 0) & "," & vbCrLf
            sSql &= "	BW_REP_XLS = " & IIf(ReportInfo.GenerateXls, 1, 0) & "," & vbCrLf
            sSql &= "	BW_REP_XML = " & IIf(ReportInfo.GenerateXml, 1, 0) & "," & vbCrLf
            sSql &= "	BW_REP_HLP_ID = " & ReportInfo.IdMailHelp & "," & vbCrLf
            sSql &= "	BW_REP_ACTUALIZAR_CHK = " & IIf(ReportInfo.ActualizarPorChk, 1, 0) & vbCrLf
            sSql &= "WHERE BW_REP_ID = " & ReportInfo.Id

            Return SqlHelper.ExecuteScalar(sSql, Me.ConnectionString)

        End Function

        ''' <summary>
        ''' Removes the row from the table, unlike DeleteLogic, which keeps it.
        ''' </summary>
        Public Function Delete(ByVal Id As Integer) As Integer

            Dim sSql As String = ""
            sSql &= "DELETE FROM BW_REPORTES WHERE BW_REP_ID = " & Id & vbCrLf

            Return SqlHelper.ExecuteScalar(sSql, Me.ConnectionString)

        End Function

        ''' <summary>
        ''' Sets the row to 'I'. The id lookup, FindBy, SimpleHelpFindBy and GetId then stop
        ''' returning it, but GetReport(ReportName) still finds it.
        ''' </summary>
        Public Function DeleteLogic(ByVal Id As Integer) As Integer

            Dim sSql As String = ""
            sSql &= "UPDATE BW_REPORTES SET BW_REP_ACTIVO = 'I' WHERE BW_REP_ID = " & Id & vbCrLf

            Return SqlHelper.ExecuteScalar(sSql, Me.ConnectionString)

        End Function
#End Region

#Region "Reportes"
        ''' <summary>
        ''' Shared mapper from a BW_REPORTES row to a CLS_ReportInfo. Columns holding DBNull are
        ''' skipped, so those properties keep the object's defaults.
        ''' </summary>
        Protected Function GetReport(ByVal Row As DataRow) As CLS_ReportInfo

            Dim oReport As CLS_ReportInfo = Nothing

            If Row IsNot Nothing Then
                oReport = New CLS_ReportInfo()
                With oReport

                    If IsDBNull(Row("BW_REP_BASICO")) = False Then _
                        .IsBasic = Row("BW_REP_BASICO")
                    ' Configuration, Description and Name are read with ToString.Trim instead of
                    ' an IsDBNull check, so a DBNull value becomes an empty string.
                    .Configuration = Row("BW_REP_CONFIGURATION").ToString.Trim
                    .Description = Row("BW_REP_DESCRIPCION").ToString.Trim
                    If IsDBNull(Row("BW_REP_TPLGEN")) = False Then
                        .IsCommonTemplate = Row("BW_REP_TPLGEN")
                    End If
                    ' IsActive is only ever set to False here. Any value other than 'I' leaves the
                    ' default that CLS_ReportInfo gives it.
                    If Row("BW_REP_ACTIVO").ToString.Trim = "I" Then
                        .IsActive = False
                    End If
                    If IsDBNull(Row("BW_REP_XLS")) = False Then
                        .GenerateXls = Row("BW_REP_XLS")
                    End If
                    If IsDBNull(Row("BW_REP_XML")) = False Then
                        .GenerateXml = Row("BW_REP_XML")
                    End If
                    If IsDBNull(Row("BW_REP_ID")) = False Then
                        .Id = Row("BW_REP_ID")
                    End If
                    If IsDBNull(Row("BW_REP_HLP_ID")) = False Then
                        .IdMailHelp = Row("BW_REP_HLP_ID")
                    End If
                    .Name = Row("BW_REP_NOMBRE").ToString.Trim
                    If IsDBNull(Row("BW_REP_REPORTEX")) = False Then
                        .ReporteX = Row("BW_REP_REPORTEX")
                    End If
                    If IsDBNull(Row("BW_REP_SQLS")) = False Then
                        .SQLStatement = Row("BW_REP_SQLS")
                    End If
                    If IsDBNull(Row("BW_REP_SP")) = False Then
                        .StoredProcedure = Row("BW_REP_SP")
                    End If
                    If IsDBNull(Row("BW_REP_BW_ID")) = False Then
                        .BookWorkSpaceId = Row("BW_REP_BW_ID")
                    End If
                    If IsDBNull(Row("BW_REP_TIPOREP")) = False Then
                        .ReportType = Row("BW_REP_TIPOREP")
                    End If
                    If IsDBNull(Row("BW_REP_ACTUALIZAR_CHK")) = False Then
                        .ActualizarPorChk = Row("BW_REP_ACTUALIZAR_CHK")
                    End If

                End With
            Else
                ' An absent row is an error for this mapper. The public lookups return Nothing
                ' instead when their query finds no rows.
                Throw New Exception("Row no puede ser nothing")
            End If

            Return oReport

        End Function

        ''' <summary>
        ''' Returns Nothing when no row has this id or when the row is inactive ('I'). Only the
        ''' first row is mapped.
        ''' </summary>
        Public Function GetReport(ByVal ReportId As Integer) As CLS_ReportInfo

            Dim oReport As CLS_ReportInfo = Nothing

            Dim dtReport As DataTable = SqlHelper.ExecuteDatatable("SELECT * FROM BW_REPORTES WHERE BW_REP_ID = " & ReportId & " AND BW_REP_ACTIVO = 'A'", Me.ConnectionString)
            If dtReport IsNot Nothing Then
                If dtReport.Rows.Count > 0 Then
                    oReport = GetReport(dtReport.Rows(0))
                End If
            End If

            Return oReport

        End Function

        ''' <summary>
        ''' Unlike the id lookup, this query does not filter on BW_REP_ACTIVO, so it can return an
        ''' inactive report. When several rows share the name, the first row returned is used.
        ''' </summary>
        Public Function GetReport(ByVal ReportName As String) As CLS_ReportInfo

            Dim oReport As CLS_ReportInfo = Nothing

            Dim dtReport As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM BW_REPORTES WHERE BW_REP_NOMBRE = '{0}'", sqlEscape(ReportName)), Me.ConnectionString)
            If dtReport IsNot Nothing Then
                If dtReport.Rows.Count > 0 Then
                    oReport = GetReport(dtReport.Rows(0))
                End If
            End If

            Return oReport

        End Function

        ''' <summary>
        ''' Gives True only when exactly one active row matches. A count of 0 returns False, and so
        ''' does a count of 2 or more.
        ''' </summary>
        Public Function HasQuestion(Id As Integer) As Boolean

            Dim resp As Boolean = False
            If CInt(SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM BW_PREGUNTASCORTAS_CAT_PREGUNTA WHERE QCC_ID = " & Id & " AND QCC_ACTIVO = 'A'", Me.ConnectionString)) = 1 Then
                resp = True
            End If

            Return resp

        End Function

        ''' <summary>
        ''' Works as a query by example. Each property of Reporte that differs from the value in a
        ''' freshly constructed CLS_ReportInfo adds one AND condition. For example, if only Id = 5
        ''' differs from the defaults, the result is WHERE BW_REP_ACTIVO = 'A' AND BW_REP_ID = 5.
        ''' </summary>
        Public Overridable Function FindBy(ByVal Reporte As CLS_ReportInfo) As List(Of CLS_ReportInfo)

            If Reporte Is Nothing Then Throw New Exception("Reporte no puede ser nothing")

            Dim sWhere As String = "WHERE BW_REP_ACTIVO = 'A'"
            Dim otmod As New CLS_ReportInfo
            With Reporte
                If .Id <> otmod.Id Then sWhere &= " AND BW_REP_ID = " & .Id
                ' Name is an exact match that ignores case, because of LOWER on both sides.
                If .Name <> otmod.Name Then sWhere &= " AND LOWER(BW_REP_NOMBRE) = LOWER('" & sqlEscape(.Name) & "')"
                ' Description is a substring match using LIKE '%text%'. The check against the
                ' default ignores case, so a value that differs from the default only in letter
                ' case adds no filter.
                If String.Compare(.Description, otmod.Description, True) <> 0 Then sWhere &= " AND LOWER(BW_REP_DESCRIPCION) LIKE LOWER('%" & (sqlEscape(.Description)) & "%')"
                ' ReportType is compared as a quoted literal here, while Insert and Update write
                ' it unquoted.
                If .ReportType <> otmod.ReportType Then sWhere &= " AND BW_REP_TIPOREP = '" & sqlEscape(.ReportType) & "'"
                If .StoredProcedure <> otmod.StoredProcedure Then sWhere &= " AND BW_REP_SP = '" & sqlEscape(.StoredProcedure) & "'"
                If .BookWorkSpaceId <> otmod.BookWorkSpaceId Then sWhere &= " AND BW_REP_BW_ID = " & .BookWorkSpaceId
            End With

            ' Results are ordered by name and mapped through GetReport(DataRow). An empty list is
            ' returned when nothing matches.
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM BW_REPORTES {0} ORDER BY BW_REP_NOMBRE", sWhere), Me.ConnectionString)
            Dim ltRepor As New List(Of CLS_ReportInfo)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each Row As DataRow In dt.Rows
                    ltRepor.Add(GetReport(Row))
                Next
            End If

            Return ltRepor

        End Function

        ''' <summary>
        ''' Uses the same query-by-example filters as FindBy, with three differences: Name and
        ''' StoredProcedure are compared to the defaults after Trim and ToUpper, there is no
        ''' BookWorkSpaceId filter, and there is no ORDER BY.
        ''' </summary>
        Public Function SimpleHelpFindBy(ByVal Report As CLS_ReportInfo) As List(Of CLS_ReportInfo)

            If Report Is Nothing Then Throw New Exception("Reporte no puede ser nothing")

            Dim sWhere As String = "WHERE BW_REP_ACTIVO = 'A'"
            Dim otmod As New CLS_ReportInfo
            If Report.Id <> otmod.Id Then sWhere &= " AND BW_REP_ID = " & Report.Id
            If Report.Name.Trim.ToUpper <> otmod.Name.Trim.ToUpper Then sWhere &= " AND LOWER(BW_REP_NOMBRE) = LOWER('" & sqlEscape(Report.Name) & "')"
            If String.Compare(Report.Description, otmod.Description, True) <> 0 Then sWhere &= " AND LOWER(BW_REP_DESCRIPCION) LIKE LOWER('%" & sqlEscape(Report.Description) & "%')"
            If Report.ReportType <> otmod.ReportType Then sWhere &= " AND BW_REP_TIPOREP = '" & sqlEscape(Report.ReportType) & "'"
            If Report.StoredProcedure.Trim.ToUpper <> otmod.StoredProcedure.Trim.ToUpper Then sWhere &= " AND BW_REP_SP = '" & sqlEscape(Report.StoredProcedure) & "'"

            ' Only the id and the name are selected, so the other properties of each returned item
            ' keep their constructor defaults.
            Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT BW_REP_ID, BW_REP_NOMBRE FROM BW_REPORTES " & sWhere, Me.ConnectionString)
            Dim ltRepor As New List(Of CLS_ReportInfo)

            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each Row As DataRow In dt.Rows
                    ltRepor.Add(New CLS_ReportInfo() With {.Id = Row("BW_REP_ID"), .Name = Row("BW_REP_NOMBRE").ToString.Trim()})
                Next
            End If

            Return ltRepor

        End Function

        ''' <summary>
        ''' Looks up the id of an active report with an exact name match. The scalar from
        ''' SqlHelper.ExecuteScalar is returned as an Integer.
        ''' </summary>
        Public Function GetId(ByVal ReportName As String) As Integer

            Dim sSql As String = "SELECT BW_REP_ID FROM BW_REPORTES WHERE BW_REP_NOMBRE = '{0}' AND BW_REP_ACTIVO = 'A'"

            Return SqlHelper.ExecuteScalar(String.Format(sSql, sqlEscape(ReportName)), Me.ConnectionString)

        End Function

#End Region

    End Class

End Namespace
