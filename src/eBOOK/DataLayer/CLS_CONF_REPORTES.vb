Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports SDK = LORVAVEX.PROCNASA

Namespace eBOOK.DataLayer
    ''' <summary>
    ''' Holds one CONF_REPORTES row in its properties. The constructors load a row by Id or by name.
    ''' Insert, Update, Delete and DeleteLogic write to the table from the current property values.
    ''' FindBy and SimpleHelp_findBy search by comparing a template instance against a freshly built
    ''' default instance.
    ''' </summary>
    Public Class CLS_CONF_REPORTES

#Region " Constructores "

        ''' <summary>
        ''' Leaves every property at its declared default. FindBy and SimpleHelp_findBy create an
        ''' instance this way as the baseline of defaults that decides which fields of a search
        ''' template become filter conditions.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Loads the row whose Id matches through FindById. If no row matches, no error is raised
        ''' and every property keeps its default, so Id stays 0; for example, New(999) on a table
        ''' without that Id yields Id = 0.
        ''' </summary>
        Public Sub New(ByVal ReportId As Integer)
            FindById(ReportId)
        End Sub

        ''' <summary>
        ''' Loads a row by exact name through FindByName. As with the Id constructor, a name with no
        ''' match leaves all properties at their defaults instead of failing.
        ''' </summary>
        Public Sub New(ByVal ReportName As String)
            FindByName(ReportName)
        End Sub

#End Region

#Region " Propiedades "

        ''' <summary>
        ''' Insert does not write Id. Update, Delete, DeleteLogic and HasQuestion use it as the row
        ''' key, so it must hold a loaded or known Id before those calls.
        ''' </summary>
        Public Property Id() As Integer
        Public Property Nombre() As String = String.Empty
        ''' <summary>
        ''' Stored across three columns, Cadena, Cadena2 and Cadena3, of up to 4000 characters each.
        ''' Insert and Update therefore write at most the first 12000 characters, and HidrateRow
        ''' joins the three parts back together.
        ''' </summary>
        Public Property Cadena() As String = String.Empty
        Public Property Basico As Boolean = False
        ''' <summary>
        ''' Split across SentenciaSql, SentenciaSql2 and SentenciaSql3 in 4000-character parts, the
        ''' same way as Cadena.
        ''' </summary>
        Public Property SentenciaSql() As String = String.Empty
        ''' <summary>
        ''' Insert and Update write 1 for any nonzero value and 0 otherwise, because an Integer
        ''' compared with Nothing is compared with 0. HidrateRow reads the column back as 1 or 0, so
        ''' a value of 7 set here returns as 1 after a reload.
        ''' </summary>
        Public Property ReporteX() As Integer
        Public Property Tablero() As Integer
        Public Property StoredProc() As String = String.Empty
        ''' <summary>
        ''' Defaults to SDK.Constants.ACTIVO. FindBy and SimpleHelp_findBy always add an Estatus
        ''' condition, so a search template left at this default matches only rows holding that same
        ''' status.
        ''' </summary>
        Public Property Estatus() As String = SDK.Constants.ACTIVO
        Public Property Common_Template() As Boolean = False
        Public Property GenerateXLS() As Boolean
        Public Property GenerateXML() As Boolean
        ''' <summary>
        ''' Filled only by HidrateRow; neither Insert nor Update writes this column.
        ''' </summary>
        Public Property IdHelpMail() As Integer
#End Region

#Region " Metodos "

        ''' <summary>
        ''' Permite ingresar un reporte
        ''' </summary>
        Public Overridable Function Insert() As Integer
            ' Builds a literal INSERT in which each text value is passed through sqlEscape and
            ' wrapped in single quotes, and each Boolean becomes 1 or 0. Mid splits long text into
            ' the three columns: a 9000-character Cadena gives parts 1–4000, 4001–8000 and
            ' 8001–9000, while a 100-character Cadena gives empty strings for Cadena2 and Cadena3,
            ' because Mid returns an empty string when the start lies past the end.
            Try
                Return CInt(DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(("INSERT INTO CONF_REPORTES ( Nombre, Cadena, Cadena2, Cadena3, Basico, " + vbCrLf +
                                                                            " SentenciaSQL, SentenciaSQL2, SentenciaSQL3, ReporteX, Tablero, StoredProc, Estatus, Common_Template, GenerateXLS, GenerateXML ) VALUES (" + vbCrLf +
                                                                            "'" + SDK.Funciones.sqlEscape(Nombre) + "'," + vbCrLf +
                                                                            "'" + SDK.Funciones.sqlEscape(Mid(Cadena, 1, 4000)) + "'," + vbCrLf + "'" + SDK.Funciones.sqlEscape(Mid(Cadena, 4001, 4000)) + "'," + vbCrLf + "'" + SDK.Funciones.sqlEscape(Mid(Cadena, 8001, 4000)) + "'," + vbCrLf +
                                                                            "" & IIf(Basico, 1, 0) & "," + vbCrLf +
                                                                            "'" & SDK.Funciones.sqlEscape(Mid(SentenciaSql, 1, 4000)) & "'," + vbCrLf + "'" & SDK.Funciones.sqlEscape(Mid(SentenciaSql, 4001, 4000)) & "'," + vbCrLf + "'" & SDK.Funciones.sqlEscape(Mid(SentenciaSql, 8001, 4000)) & "'," + vbCrLf +
                                                                            "" & IIf(ReporteX <> Nothing, 1, 0) & "," + vbCrLf +
                                                                            "" & Tablero & "," + vbCrLf +
                                                                            "'" & SDK.Funciones.sqlEscape(StoredProc) & "'," + vbCrLf + "'" &
                                                                            SDK.Funciones.sqlEscape(Estatus) & "'," + vbCrLf +
                                                                            "" & IIf(Common_Template, 1, 0) & "," + vbCrLf +
                                                                            "" & IIf(GenerateXLS, 1, 0) & "," + vbCrLf +
                                                                            "" & IIf(GenerateXML, 1, 0) & ")"), SDK.[GLOBAL].CONFIG.SystemConnectionString))
            Catch ex As Exception
                ' Writes the failing method name and the message to the console, then throws again
                ' so the caller still sees the failure.
                Console.WriteLine("***Error SP " + ex.TargetSite.Name + " -> " + ex.Message)
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Permite actualizar los datos del reporte
        ''' </summary>
        Public Function Update() As Integer
            Try
                ' Overwrites every column except Id and IdHelpMail for the row matching Id.
                ' Because all three text parts are always written, shortening the text clears the
                ' trailing columns. For example, a Cadena cut from 5000 to 3000 characters sets
                ' Cadena2 to an empty string instead of leaving the old remainder.
                Return CInt(DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(("UPDATE CONF_REPORTES SET Nombre = '" + SDK.Funciones.sqlEscape(Nombre) + "'," + vbCrLf +
                                                                                "Cadena='" + SDK.Funciones.sqlEscape(Mid(Cadena, 1, 4000)) + "'," + vbCrLf +
                                                                                "Cadena2='" + SDK.Funciones.sqlEscape(Mid(Cadena, 4001, 4000)) + "'," + vbCrLf +
                                                                                "Cadena3='" + SDK.Funciones.sqlEscape(Mid(Cadena, 8001, 4000)) + "'," + vbCrLf +
                                                                                "Basico=" & IIf(Basico, 1, 0) & "," + vbCrLf +
                                                                                "SentenciaSql='" & SDK.Funciones.sqlEscape(Mid(SentenciaSql, 1, 4000)) & "'," + vbCrLf +
                                                                                "SentenciaSql2='" & SDK.Funciones.sqlEscape(Mid(SentenciaSql, 4001, 4000)) & "'," + vbCrLf +
                                                                                "SentenciaSql3='" & SDK.Funciones.sqlEscape(Mid(SentenciaSql, 8001, 4000)) & "'," + vbCrLf +
                                                                                "ReporteX=" & IIf(ReporteX <> Nothing, 1, 0) & "," + vbCrLf +
                                                                                "Tablero=" & Tablero & "," + vbCrLf +
                                                                                "StoredProc='" & SDK.Funciones.sqlEscape(StoredProc) & "'," + vbCrLf +
                                                                                "Estatus='" & SDK.Funciones.sqlEscape(Estatus) & "'," + vbCrLf +
                                                                                "Common_Template=" & IIf(Common_Template, 1, 0) & "," + vbCrLf +
                                                                                "GenerateXLS=" & IIf(GenerateXLS, 1, 0) & "," + vbCrLf +
                                                                                "GenerateXML=" & IIf(GenerateXML, 1, 0) & vbCrLf +
                                                                              " WHERE id=" & Id & " "), SDK.[GLOBAL].CONFIG.SystemConnectionString))
            Catch ex As Exception
                ' Same console logging and rethrow as in Insert.
                Console.WriteLine("***Error SP " + ex.TargetSite.Name + " -> " + ex.Message)
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Permite eliminar un elemento de la tabla CONF_REPORTES
        ''' </summary>
        Public Function Delete() As Integer
            Try
                ' Physically removes the row whose key equals Id. Compare DeleteLogic, which keeps
                ' the row.
                Return CInt(DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(
                            "DELETE FROM CONF_REPORTES WHERE Id = " + CStr(Id) + " ", SDK.[GLOBAL].CONFIG.SystemConnectionString)
                            )
            Catch ex As Exception
                Console.WriteLine("***Error SP " + ex.TargetSite.Name + " -> " + ex.Message)
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Permite eliminar en forma logica el Reporte (cambia el estatus)
        ''' </summary>
        Public Function DeleteLogic() As Integer
            Try
                ' Keeps the row but sets Estatus to 0. FindById, FindByName and GetId do not
                ' filter on Estatus, so a row marked this way can still be loaded by Id or by
                ' name.
                Return CInt(DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(
                            "UPDATE CONF_REPORTES SET Estatus=0 WHERE Id = " + CStr(Id) + " ", SDK.[GLOBAL].CONFIG.SystemConnectionString)
                            )
            Catch ex As Exception
                Console.WriteLine("***Error SP " + ex.TargetSite.Name + " -> " + ex.Message)
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Dado un row seleccionado con los datos, se procede a ubicarlos en las propiedades del Objeto
        ''' </summary>
        ''' <param name="row">Fila seleccionada</param>
        Private Sub HidrateRow(row As DataRow)
            ' Copies the columns of one CONF_REPORTES row into the properties. Each column named
            ' here must exist in the row, because indexing a missing column throws; the catch
            ' below then rewraps that error.
            Try
                If row IsNot Nothing Then
                    ' Integer and Boolean columns are assigned only when they are not DBNull, so a
                    ' null keeps the property's current value. Text columns instead go through
                    ' ToString, which turns DBNull into an empty string.
                    If Not IsDBNull(row("Id")) Then
                        Id = CInt(row("Id"))
                    End If
                    Nombre = row("Nombre").ToString().Trim()
                    ' Each of the three parts is trimmed before joining. Any spaces at the end of
                    ' one 4000-character part, or at the start of the next, are dropped, so such
                    ' text comes back shorter than it was written.
                    Cadena = row("Cadena").ToString().Trim() + row("Cadena2").ToString().Trim() + row("Cadena3").ToString().Trim()
                    If Not IsDBNull(row("basico")) Then
                        Basico = CBool(row("basico"))
                    End If
                    ' Unlike Cadena, the parts are joined without trimming, so spacing across the
                    ' 4000-character boundaries is kept as stored.
                    SentenciaSql = row("SentenciaSql").ToString() + row("SentenciaSql2").ToString() + row("SentenciaSql3").ToString()
                    If Not IsDBNull(row("ReporteX")) Then
                        ' Reads the column as a Boolean and stores it as 1 or 0, matching the form
                        ' Insert and Update write.
                        ReporteX = CInt(IIf(CBool(row("ReporteX")), 1, 0))
                    End If
                    If Not IsDBNull(row("Tablero")) Then
                        Tablero = CInt(row("Tablero"))
                    End If
                    StoredProc = row("StoredProc").ToString().Trim()
                    Estatus = row("Estatus").ToString().Trim()
                    If Not IsDBNull(row("Common_Template")) Then
                        Common_Template = CBool(row("Common_Template"))
                    End If
                    If Not IsDBNull(row("GenerateXLS")) Then
                        GenerateXLS = CBool(row("GenerateXLS"))
                    End If
                    If Not IsDBNull(row("GenerateXML")) Then
                        GenerateXML = CBool(row("GenerateXML"))
                    End If
                    If Not IsDBNull(row("IdHelpMail")) Then
                        IdHelpMail = CInt(row("IdHelpMail"))
                    End If
                Else
                    ' A null row raises an exception that the catch below turns into the same
                    ' wrapped message as any other failure in this method.
                    Throw New Exception("DataRow nulo")
                End If
            Catch ex As Exception
                ' Every failure here is thrown again as a new plain Exception whose message
                ' carries the original message after a fixed prefix.
                Dim message = String.Format("Error al construir instancia de DTO con datos de DataRow: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try

        End Sub

        ''' <summary>
        ''' Encuentra un Reporte de acuerdo a su Id
        ''' </summary>
        Private Sub FindById(ReportId As Integer)
            Try
                ' Because ReportId is an Integer, CStr produces only an optional sign and digits
                ' for the WHERE clause.
                Dim dt As DataTable = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(
                            "SELECT * FROM CONF_REPORTES WHERE Id = " + CStr(ReportId) + " ", SDK.[GLOBAL].CONFIG.SystemConnectionString
                            )
                If dt IsNot Nothing Then
                    ' Only the first row is used, and an empty result leaves the properties
                    ' untouched. This is why the Integer constructor does not fail when no row
                    ' exists.
                    If dt.Rows.Count > 0 Then HidrateRow(dt.Rows(0))
                End If
            Catch ex As Exception
                ' Errors from HidrateRow pass through here too. In that case the final message
                ' carries both the HidrateRow prefix and this one.
                Dim message = String.Format("Error al seleccionar objetos DTO Reporte: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Sub

        ''' <summary>
        ''' Encuenta un Reporte que concuerde con el Nombre indicado
        ''' </summary>
        Private Sub FindByName(ReportName As String)
            Try
                ' Single quotes in the name are doubled before quoting, so Q'1 becomes 'Q''1'.
                ' Matching is exact apart from whatever case and trailing-space rules the database
                ' collation applies.
                Dim dt As DataTable = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(
                                String.Format("SELECT * FROM CONF_REPORTES WHERE Nombre = '{0}'", Replace(ReportName, "'", "''")), SDK.[GLOBAL].CONFIG.SystemConnectionString
                                )
                If dt IsNot Nothing Then
                    ' If several rows share the name, only the first row returned is loaded; the
                    ' query sets no ordering.
                    If dt.Rows.Count > 0 Then HidrateRow(dt.Rows(0))
                End If
            Catch ex As Exception
                Dim message = String.Format("Error al seleccionar objetos DTO Reporte: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Sub

        ''' <summary>
        ''' Se verifica si es componente de una pregunta, para su eliminación
        ''' </summary>
        Public Function HasQuestion() As Boolean
            Try
                ' Counts active CONF_FORMULS rows that point to this report's Id. The function
                ' returns True only when the count is exactly 1; any other count reaches the end
                ' of the function, which returns False, the Visual Basic default for Boolean.
                If CInt(DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(
                            "SELECT COUNT(*) FROM CONF_FORMULS WHERE ReportId = " + CStr(Id) + " AND Estatus = 1", SDK.[GLOBAL].CONFIG.SystemConnectionString)
                            ) = 1 Then Return True
            Catch ex As Exception
                ' Logs with a fixed method label instead of TargetSite, then throws again.
                Console.WriteLine("***Error SP HasQuestion -> " + ex.Message)
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Permite realizar la busqueda de reportes
        ''' </summary>
        Public Shared Function FindBy(ByVal Reporte As CLS_CONF_REPORTES) As List(Of CLS_CONF_REPORTES)
            ' Collects the WHERE conditions. Before each addition, checking whether cadena is
            ' still blank decides whether the new condition needs a leading AND.
            Dim cadena As String = String.Empty
            Try
                If Reporte IsNot Nothing Then

                    ' A field becomes a filter only when it differs from the default instance. So
                    ' a default value such as Basico = False, Tablero = 0 or an empty Nombre can
                    ' never be searched for. For example, a template with Nombre "Ventas" and
                    ' Tablero 3 produces WHERE Estatus='…' AND Nombre='Ventas' AND Tablero=3.
                    Dim oTemplate As New CLS_CONF_REPORTES
                    With Reporte
                        If .Basico <> oTemplate.Basico Then
                            If cadena.Trim = String.Empty Then
                                cadena &= " Basico = " & IIf(.Basico, 1, 0)
                            Else
                                cadena &= " AND Basico = " & IIf(.Basico, 1, 0)
                            End If
                        End If
                        If .Common_Template <> oTemplate.Common_Template Then
                            If cadena.Trim = String.Empty Then
                                cadena += " Common_Template=" + CStr(IIf(.Common_Template, 1, 0))
                            Else
                                cadena += " AND Common_Template=" + CStr(IIf(.Common_Template, 1, 0))
                            End If
                        End If
                        ' Estatus is added unconditionally. It opens the clause only when neither
                        ' Basico nor Common_Template differed from its default.
                        If cadena.Trim = String.Empty Then
                            cadena += " Estatus='" + SDK.Funciones.sqlEscape(.Estatus) + "' "
                        Else
                            cadena += " AND Estatus='" + SDK.Funciones.sqlEscape(.Estatus) + "' "
                        End If
                        If .Id <> oTemplate.Id Then
                            If cadena.Trim = String.Empty Then
                                cadena += " id=" + CStr(.Id)
                            Else
                                cadena += " AND id=" + CStr(.Id)
                            End If
                        End If
                        ' The comparison with the default ignores case and surrounding spaces, so
                        ' a name made only of spaces adds no filter. A name that passes is written
                        ' untrimmed into the SQL.
                        If .Nombre.Trim.ToUpper <> oTemplate.Nombre.Trim.ToUpper Then
                            If cadena.Trim = String.Empty Then
                                cadena += " Nombre='" + SDK.Funciones.sqlEscape(.Nombre) + "' "
                            Else
                                cadena += " AND Nombre='" + SDK.Funciones.sqlEscape(.Nombre) + "' "
                            End If
                        End If
                        ' Compared with the default of 0 and written as the raw integer.
                        If .ReporteX <> oTemplate.ReporteX Then
                            If cadena.Trim = String.Empty Then
                                cadena += " ReporteX=" + CStr(.ReporteX)
                            Else
                                cadena += " AND ReporteX=" + CStr(.ReporteX)
                            End If
                        End If
                        If .StoredProc.Trim.ToUpper <> oTemplate.StoredProc.Trim.ToUpper Then
                            If cadena.Trim = String.Empty Then
                                cadena += " StoredProc='" + SDK.Funciones.sqlEscape(.StoredProc) + "' "
                            Else
                                cadena += " AND StoredProc='" + SDK.Funciones.sqlEscape(.StoredProc) + "' "
                            End If
                        End If
                        If .Tablero <> oTemplate.Tablero Then
                            If cadena.Trim = String.Empty Then
                                cadena += " Tablero=" + CStr(.Tablero)
                            Else
                                cadena += " AND Tablero=" + CStr(.Tablero)
                            End If
                        End If
                    End With
                    ' Because the Estatus condition is always added, cadena is never blank at this
                    ' point, so WHERE is always prefixed.
                    If cadena.Trim <> String.Empty Then
                        cadena = String.Format("WHERE {0}", cadena)
                    End If
                    ' Selects only Id. Each match is then loaded in full through the Integer
                    ' constructor, which costs one extra query per row returned.
                    Dim dt As DataTable = DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(
                        String.Format("SELECT Id FROM CONF_REPORTES {0}", cadena), SDK.[GLOBAL].CONFIG.SystemConnectionString)
                    If dt IsNot Nothing Then
                        ' When no row matches, the code falls through and the function returns
                        ' Nothing rather than an empty list. It does the same after logging a null
                        ' template, so callers must test the result for Nothing.
                        If dt.Rows.Count > 0 Then
                            Dim objList As New List(Of CLS_CONF_REPORTES)
                            For Each row As DataRow In dt.Rows
                                objList.Add(New CLS_CONF_REPORTES(CInt(row("Id"))))
                            Next
                            Return objList
                        End If
                    End If
                Else
                    Console.WriteLine("Nulo Reporte")
                End If
            Catch ex As Exception
                ' Logs the failing method and message, then throws again.
                Console.WriteLine("***Error SP " + ex.TargetSite.Name + " -> " + ex.Message)
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Busqueda de filtrado simple para efectos de Listado de Ayuda
        ''' </summary>
        Public Shared Function SimpleHelp_findBy(ByVal Report As CLS_CONF_REPORTES) As CLS_CONF_REPORTES()
            ' Applies the same filter rules as FindBy, except that Tablero is never filtered. It
            ' queries through SDK.DataAccess.SqlHelper and returns an array in which each entry
            ' has only Id and Nombre filled.
            Dim cadena As String = String.Empty
            Dim objList As CLS_CONF_REPORTES()
            Try
                If Report IsNot Nothing Then

                    Dim oTemplate As New CLS_CONF_REPORTES
                    With Report
                        If .Basico <> oTemplate.Basico Then
                            If cadena.Trim = String.Empty Then
                                cadena &= " Basico = " & IIf(.Basico, 1, 0)
                            Else
                                cadena &= " AND Basico = " & IIf(.Basico, 1, 0)
                            End If
                        End If
                        If .Common_Template <> oTemplate.Common_Template Then
                            If cadena.Trim = String.Empty Then
                                cadena += " Common_Template=" + CStr(IIf(.Common_Template, 1, 0))
                            Else
                                cadena += " AND Common_Template=" + CStr(IIf(.Common_Template, 1, 0))
                            End If
                        End If
                        If cadena.Trim = String.Empty Then
                            cadena += " Estatus='" + SDK.Funciones.sqlEscape(.Estatus) + "' "
                        Else
                            cadena += " AND Estatus='" + SDK.Funciones.sqlEscape(.Estatus) + "' "
                        End If
                        If Not (.Id = oTemplate.Id) Then
                            If cadena.Trim = String.Empty Then
                                cadena += " id=" + CStr(.Id)
                            Else
                                cadena += " AND id=" + CStr(.Id)
                            End If
                        End If
                        If .Nombre.Trim.ToUpper <> oTemplate.Nombre.Trim.ToUpper Then
                            If cadena.Trim = String.Empty Then
                                cadena += " Nombre='" + SDK.Funciones.sqlEscape(.Nombre) + "' "
                            Else
                                cadena += " AND Nombre='" + SDK.Funciones.sqlEscape(.Nombre) + "' "
                            End If
                        End If
                        If .ReporteX <> oTemplate.ReporteX Then
                            If cadena.Trim = String.Empty Then
                                cadena += " ReporteX=" + CStr(.ReporteX)
                            Else
                                cadena += " AND ReporteX=" + CStr(.ReporteX)
                            End If
                        End If
                        If .StoredProc.Trim.ToUpper <> oTemplate.StoredProc.Trim.ToUpper Then
                            If cadena.Trim = String.Empty Then
                                cadena += " StoredProc='" + SDK.Funciones.sqlEscape(.StoredProc) + "' "
                            Else
                                cadena += " AND StoredProc='" + SDK.Funciones.sqlEscape(.StoredProc) + "' "
                            End If
                        End If
                    End With
                    If cadena.Trim <> String.Empty Then
                        ' The leading space keeps WHERE apart from the table name, because the
                        ' SELECT text below ends without a trailing space.
                        cadena = " WHERE " + cadena
                    End If
                    Dim dt As DataTable = SDK.DataAccess.SqlHelper.ExecuteDatatable(
                        "SELECT Id,Nombre FROM CONF_REPORTES" + cadena, SDK.[GLOBAL].CONFIG.SystemConnectionString)
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            ' Starts from a zero-length array. Each row then enlarges it by one
                            ' with ReDim Preserve and fills the new last slot, so after three rows
                            ' the array has indices 0 to 2.
                            ReDim objList(-1)
                            For Each row As DataRow In dt.Rows
                                ReDim Preserve objList(objList.Length)
                                ' Entries are built with the parameterless constructor. Apart from
                                ' Id and Nombre, every property holds its declared default, not
                                ' the stored value.
                                objList(objList.Length - 1) = New CLS_CONF_REPORTES()
                                objList(objList.Length - 1).Id = CInt(row("Id"))
                                objList(objList.Length - 1).Nombre = row("Nombre").ToString().Trim()
                            Next
                            Return objList
                        End If
                    End If
                Else
                    Console.WriteLine("Nulo Reporte")
                End If
            Catch ex As Exception
                ' The error is logged but not thrown again. On failure the function returns
                ' Nothing, exactly as it does for no match or a null template.
                Console.WriteLine("***Error SP " + ex.TargetSite.Name + " -> " + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Dado un nombre del reporte retorna su Id
        ''' </summary>
        ''' <param name="ReportName">Nombre del Reporte</param>
        ''' <returns>El id del reporte</returns>
        Public Shared Function GetId(ByVal ReportName As String) As Integer
            Try
                ' Doubles single quotes in the name as FindByName does. ExecuteScalar yields the
                ' first column of the first row, so duplicate names give the first Id returned.
                Return CInt(DataAccess.SQL.SQLDisconectedSchema.ExecuteScalar(
                            String.Format("SELECT Id FROM CONF_REPORTES WHERE Nombre = '{0}'", Replace(ReportName, "'", "''")), SDK.[GLOBAL].CONFIG.SystemConnectionString))
            Catch ex As Exception
                ' Any failure, including a result that CInt cannot convert, is thrown again as a
                ' new Exception with this prefix.
                Dim message = String.Format("Error el id del reporte: {0}", ex.Message)
                Console.WriteLine(message)
                Throw New Exception(message)
            End Try
        End Function

#End Region

    End Class
End Namespace
