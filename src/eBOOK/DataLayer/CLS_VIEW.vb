Option Explicit On

Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess

Namespace eBOOK.DataLayer
''' <summary>
''' Looks up rows of the VIEWS table, with CLS_VIEW serving both as the search sample and as the
''' result type. FindBy and SimpleHelp_FindBy work by example: each property of the sample that
''' differs from a freshly constructed CLS_VIEW adds an equality test to a WHERE clause, and Estatus
''' is added every time. FindBy rebuilds each matching row through the key constructor, so the base
''' class loads it in full. SimpleHelp_FindBy fills only the key and description. The remaining
''' shared functions return key/description tables of rows with ESTATUS = 1, or an id looked up by
''' name. All queries run on LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString.
''' </summary>
Public Class CLS_VIEW
Inherits CLS_CONF_DOC

#Region " Constructors "
    ''' <summary>
    ''' Besides creating empty instances, both FindBy methods use this constructor to build the
    ''' baseline of default values; a sample property equal to the baseline's value adds no filter.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>The view's template: the CONF_DOC row of Cve_Doc.</summary>
    Public Sub New(ByVal Cve_Doc As Integer)
        ' FindBy builds each of its results through this constructor, so every row it returns is
        ' loaded again by the base class from its key.
        MyBase.New(Cve_Doc)
    End Sub
#End Region

#Region " Properties "
    Public Property ConnectionString As String
#End Region

#Region " Finds "
    ''' <summary>
    ''' Returns every VIEWS row matching the sample's non-default properties, each loaded as a full
    ''' CLS_VIEW. Returns Nothing, not an empty array, when the sample is Nothing or no row matches.
    ''' </summary>
    Public Function FindBy(View As CLS_VIEW) As CLS_VIEW()
        Dim Where As String = String.Empty
        Dim Register As DataTable
        Dim result() As CLS_VIEW = Nothing
        Try
            If Not View Is Nothing Then
                ' Baseline instance: comparing the sample against it decides which properties
                ' count as search criteria, so a criterion equal to the default value can never be
                ' searched for.
                Dim vw As New CLS_VIEW

                ' Numeric criteria are appended unquoted; the first condition found opens the
                ' clause with WHERE and each later one is joined with AND.
                If View.Alto_Pnlenc <> vw.Alto_Pnlenc Then
                    If Where.Trim() = String.Empty Then
                        Where &= "WHERE [VIEW].Alto_Pnlenc = " & View.Alto_Pnlenc
                    Else
                        Where &= " AND [VIEW].Alto_Pnlenc = " & View.Alto_Pnlenc
                    End If
                End If

                If View.Common_Template <> vw.Common_Template Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Common_Template = " & View.Common_Template
                    Else
                        Where &= " AND [VIEW].Common_Template = " & View.Common_Template
                    End If
                End If

                If View.Cve_Bloq <> vw.Cve_Bloq Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Cve_Bloq = " & View.Cve_Bloq
                    Else
                        Where &= " AND [VIEW].Cve_Bloq = " & View.Cve_Bloq
                    End If
                End If

                If View.Cve_Doc <> vw.Cve_Doc Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Cve_Doc = " & View.Cve_Doc
                    Else
                        Where &= " AND [VIEW].Cve_Doc = " & View.Cve_Doc
                    End If
                End If

                ' String criteria are compared trimmed and case-insensitively against the default,
                ' but the untrimmed value is what goes into the SQL, with each single quote
                ' doubled. For example, O'Neil becomes 'O''Neil'.
                If View.Desc_Doc.Trim().ToUpper() <> vw.Desc_Doc.Trim().ToUpper() Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Desc_Doc = '" & View.Desc_Doc.Replace("'", "''") & "'"
                    Else
                        Where &= " AND [VIEW].Desc_Doc = '" & View.Desc_Doc.Replace("'", "''") & "'"
                    End If
                End If

                ' Estatus is not compared with the default, so every search is limited to the
                ' sample's Estatus. A sample left at defaults therefore returns the rows having
                ' the default status, not every row.
                If Where.Trim() = String.Empty Then
                    Where &= " WHERE [VIEW].Estatus = '" & CStr(View.Estatus).Replace("'", "''") & "'"
                Else
                    Where &= " AND [VIEW].Estatus = '" & CStr(View.Estatus).Replace("'", "''") & "'"
                End If

                If View.PlantillaPadre <> vw.PlantillaPadre Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].PlantillaPadre = " & View.PlantillaPadre
                    Else
                        Where &= " AND [VIEW].PlantillaPadre = " & View.PlantillaPadre
                    End If
                End If

                If View.Reporte.Trim().ToUpper() <> vw.Reporte.Trim().ToUpper() Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Reporte = '" & View.Reporte.Replace("'", "''") & "'"
                    Else
                        Where &= " AND [VIEW].Reporte = '" & View.Reporte.Replace("'", "''") & "'"
                    End If
                End If

                ' CInt writes Tipo_Doc as its integer value rather than its text.
                If View.Tipo_Doc <> vw.Tipo_Doc Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Tipo_Doc = " & CInt(View.Tipo_Doc)
                    Else
                        Where &= " AND [VIEW].Tipo_Doc = " & CInt(View.Tipo_Doc)
                    End If
                End If

                ' CStr turns Ult_Acc into text before quoting, so the literal follows VB's
                ' conversion rules for the property's type.
                If View.Ult_Acc <> vw.Ult_Acc Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Ult_Acc = '" & CStr(View.Ult_Acc).Replace("'", "''") & "'"
                    Else
                        Where &= " AND [VIEW].Ult_Acc = '" & CStr(View.Ult_Acc).Replace("'", "''") & "'"
                    End If
                End If

                If View.Ult_Pasw.Trim().ToUpper() <> vw.Ult_Pasw.Trim().ToUpper() Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Ult_Pasw = '" & View.Ult_Pasw.Replace("'", "''") & "'"
                    Else
                        Where &= " AND [VIEW].Ult_Pasw = '" & View.Ult_Pasw.Replace("'", "''") & "'"
                    End If
                End If

                ' Because the Estatus step always appends a condition, Where is non-empty here.
                ' The padding keeps a space between the table alias and WHERE.
                If Where.Trim() <> String.Empty Then
                    Where = " " & Where & " "
                Else
                    Where = " "
                End If

                ' All columns are selected, but only CVE_DOC is read; each object is then filled
                ' through the key constructor.
                Register = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT [VIEW].* FROM VIEWS [VIEW]" & Where, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                ' A null table and a table with zero rows both leave result as Nothing.
                If Not Register Is Nothing AndAlso Register.Rows.Count > 0 Then
                    Dim lista(-1) As CLS_VIEW
                    For Each registro As DataRow In Register.Rows
                        ' Grows the array by one slot per row and keeps its earlier entries, so
                        ' the new item always goes in the last index.
                        ReDim Preserve lista(lista.Length)
                        lista(lista.Length - 1) = New CLS_VIEW(CInt(registro.Item("CVE_DOC")))
                    Next
                    result = lista
                End If
            Else
                ' A Nothing sample is only logged; the method returns Nothing without throwing.
                Console.WriteLine("NULL ARGUMENT EXCEPTION.")
            End If
        Catch ex As Exception
            ' Logs the failing member and message, then rethrows the same exception with its stack
            ' trace intact.
            Console.WriteLine("ERROR: Function CLS_VIEWS.FindBy(ByVal View As CLS_VIEW) As CLS_VIEW() -> " & ex.TargetSite.Name & " = " & ex.Message)
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Shared variant that builds its filter in exactly the same way as FindBy, including the
    ''' mandatory Estatus test. It selects only CVE_DOC and DESC_DOC and does not call the loading
    ''' constructor, so it suits lookup lists.
    ''' </summary>
    Public Shared Function SimpleHelp_FindBy(View As CLS_VIEW) As CLS_VIEW()
        Dim Where As String = String.Empty
        Dim Register As DataTable
        Dim result() As CLS_VIEW = Nothing
        Try
            If Not View Is Nothing Then
                Dim vw As New CLS_VIEW

                If View.Alto_Pnlenc <> vw.Alto_Pnlenc Then
                    If Where.Trim() = String.Empty Then
                        Where &= "WHERE [VIEW].Alto_Pnlenc = " & View.Alto_Pnlenc
                    Else
                        Where &= " AND [VIEW].Alto_Pnlenc = " & View.Alto_Pnlenc
                    End If
                End If

                If View.Common_Template <> vw.Common_Template Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Common_Template = " & View.Common_Template
                    Else
                        Where &= " AND [VIEW].Common_Template = " & View.Common_Template
                    End If
                End If

                If View.Cve_Bloq <> vw.Cve_Bloq Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Cve_Bloq = " & View.Cve_Bloq
                    Else
                        Where &= " AND [VIEW].Cve_Bloq = " & View.Cve_Bloq
                    End If
                End If

                If View.Cve_Doc <> vw.Cve_Doc Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Cve_Doc = " & View.Cve_Doc
                    Else
                        Where &= " AND [VIEW].Cve_Doc = " & View.Cve_Doc
                    End If
                End If

                If View.Desc_Doc.Trim().ToUpper() <> vw.Desc_Doc.Trim().ToUpper() Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Desc_Doc = '" & View.Desc_Doc.Replace("'", "''") & "'"
                    Else
                        Where &= " AND [VIEW].Desc_Doc = '" & View.Desc_Doc.Replace("'", "''") & "'"
                    End If
                End If

                If Where.Trim() = String.Empty Then
                    Where &= " WHERE [VIEW].Estatus = '" & CStr(View.Estatus).Replace("'", "''") & "'"
                Else
                    Where &= " AND [VIEW].Estatus = '" & CStr(View.Estatus).Replace("'", "''") & "'"
                End If

                If View.PlantillaPadre <> vw.PlantillaPadre Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].PlantillaPadre = " & View.PlantillaPadre
                    Else
                        Where &= " AND [VIEW].PlantillaPadre = " & View.PlantillaPadre
                    End If
                End If

                If View.Reporte.Trim().ToUpper() <> vw.Reporte.Trim().ToUpper() Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Reporte = '" & View.Reporte.Replace("'", "''") & "'"
                    Else
                        Where &= " AND [VIEW].Reporte = '" & View.Reporte.Replace("'", "''") & "'"
                    End If
                End If

                If View.Tipo_Doc <> vw.Tipo_Doc Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Tipo_Doc = " & CInt(View.Tipo_Doc)
                    Else
                        Where &= " AND [VIEW].Tipo_Doc = " & CInt(View.Tipo_Doc)
                    End If
                End If

                If View.Ult_Acc <> vw.Ult_Acc Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Ult_Acc = '" & CStr(View.Ult_Acc).Replace("'", "''") & "'"
                    Else
                        Where &= " AND [VIEW].Ult_Acc = '" & CStr(View.Ult_Acc).Replace("'", "''") & "'"
                    End If
                End If

                If View.Ult_Pasw.Trim().ToUpper() <> vw.Ult_Pasw.Trim().ToUpper() Then
                    If Where.Trim() = String.Empty Then
                        Where &= " WHERE [VIEW].Ult_Pasw = '" & View.Ult_Pasw.Replace("'", "''") & "'"
                    Else
                        Where &= " AND [VIEW].Ult_Pasw = '" & View.Ult_Pasw.Replace("'", "''") & "'"
                    End If
                End If

                If Where.Trim() <> String.Empty Then
                    Where = " " & Where & " "
                Else
                    Where = " "
                End If

                ' Only the key and description columns are fetched, which matches what the loop
                ' below fills.
                Register = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT [VIEW].CVE_DOC, [VIEW].DESC_DOC FROM VIEWS [VIEW]" & Where, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                If Not Register Is Nothing AndAlso Register.Rows.Count > 0 Then
                    Dim lista(-1) As CLS_VIEW
                    For Each registro As DataRow In Register.Rows
                        ReDim Preserve lista(lista.Length)
                        ' Created with the parameterless constructor, so every property except
                        ' Cve_Doc and Desc_Doc keeps its default. Desc_Doc is trimmed when it is
                        ' read.
                        lista(lista.Length - 1) = New CLS_VIEW
                        lista(lista.Length - 1).Cve_Doc = CInt(registro.Item("CVE_DOC"))
                        lista(lista.Length - 1).Desc_Doc = registro.Item("DESC_DOC").ToString().Trim()
                    Next
                    result = lista
                End If
            Else
                Console.WriteLine("NULL ARGUMENT EXCEPTION.")
            End If
        Catch ex As Exception
            Console.WriteLine("ERROR: Shared Function CLS_VIEWS.SimpleHelp_FindBy(ByVal View As CLS_VIEW) As CLS_VIEW() -> " & ex.TargetSite.Name & " = " & ex.Message)
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Key/description list of every view whose ESTATUS is 1, in no stated order.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable
        Return SQL.SQLDisconectedSchema.ExecuteDatatable("SELECT [VIEW].CVE_DOC, [VIEW].DESC_DOC FROM VIEWS [VIEW] WHERE [VIEW].ESTATUS = 1", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Function

    ''' <summary>
    ''' Active views whose PLANTILLAPADRE equals BookId. The integer is formatted straight into the
    ''' SQL, so no quoting is needed.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable(BookId As Integer) As DataTable
        Dim result As DataTable = Nothing
        Try
            result = SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT BOOK.CVE_DOC, BOOK.DESC_DOC FROM VIEWS BOOK WHERE BOOK.ESTATUS = 1 AND BOOK.PLANTILLAPADRE = {0}", BookId), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            ' The failure is rethrown as a new Exception that carries only the original message
            ' text, so callers cannot inspect the original exception type.
            Dim mensaje = String.Format("ERROR al cargar libros del proyecto: {0}", ex.Message)
            Console.WriteLine(mensaje)
            Throw New Exception(mensaje)

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Finds the id of an active view by exact description after trimming ViewName. The scalar is
    ''' converted implicitly to Integer; when several rows match, the scalar result decides which id
    ''' comes back.
    ''' </summary>
    Public Shared Function GetViewId(ViewName As String) As Integer
        Dim result As Integer
        Try
            result = PROCNASA.DataAccess.SqlHelper.ExecuteScalar("SELECT [VIEW].CVE_DOC FROM VIEWS [VIEW] WHERE [VIEW].DESC_DOC = '" & ViewName.Trim().Replace("'", "''") & "' AND [VIEW].ESTATUS = 1", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        Catch ex As Exception
            ' As in GetSimpleHelpTable(BookId), the original exception is replaced by one that
            ' carries only its message.
            Dim mensaje = String.Format("ERROR al buscar la vista: {0}", ex.Message)
            Console.WriteLine(mensaje)
            Throw New Exception(mensaje)

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same active-view list as the parameterless GetSimpleHelpTable, but sorted by DESC_DOC in
    ''' ascending order.
    ''' </summary>
    Public Shared Function GetSimpleHelpTableActualizarProyectobyBiblioteca() As DataTable
        Return SQL.SQLDisconectedSchema.ExecuteDatatable("Select CVE_DOC,DESC_DOC FROM VIEWS WHERE (ESTATUS=1) Order by DESC_DOC Asc", LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
    End Function

#End Region

End Class
End Namespace
