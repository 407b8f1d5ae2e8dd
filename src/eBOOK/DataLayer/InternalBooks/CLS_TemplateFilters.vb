Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
Imports LORVAVEX.PROCNASA

Namespace eBOOK.DataLayer.InternalBooks
Public Class CLS_TemplateFilters
    ''' <summary>
    ''' Key passed to GetHeaderTableName and GetDetailTableName to resolve the header and detail
    ''' table names that every query in this class uses. Insert's final SELECT MAX(ID) hard-codes
    ''' the same text as a table name, so changing this constant does not change that statement.
    ''' </summary>
    Public Const bookName As String = "TemplateFilters_Sist"
    Public Property FilterId As Integer
    Public Property TemplateId As Integer
    Public Property FilterSelection As String = String.Empty
    Public Property FilterDescription As String = String.Empty
    Public Property ModifiedQuery As Boolean = False
    ''' <summary>
    ''' Starts as Nothing. Insert and Update skip the detail inserts when it is Nothing or empty.
    ''' LoadData replaces it with the result of GetFilterCollection, which is also Nothing when the
    ''' filter has no detail rows, so callers must check for Nothing before iterating.
    ''' </summary>
    Public Property FilterCollection As List(Of CLS_TemplateFilters_Detail)

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Loads the header row and its detail rows for the given ID. LoadData catches and only logs
    ''' errors, so a missing row or a failed query still yields an object with the default values
    ''' (ID 0, empty strings, Nothing collection) instead of an exception.
    ''' </summary>
    Public Sub New(ByVal filterid As Integer)
        Me.LoadData(filterid)
    End Sub

#Region "Metodos de Acceso a Datos"

    ''' <summary>
    ''' Writes the header row and one detail row per non-Nothing FilterCollection entry in a single
    ''' BEGIN…END batch sent with one ExecuteScalar call. If the configuration is missing or either
    ''' table name comes back empty, it only writes to the console and returns 0. Any exception is
    ''' logged and rethrown as a new Exception whose message wraps the original one.
    ''' </summary>
    Public Function Insert() As Integer
        Dim querystring As String
        Dim retval As Integer
        Dim fc As CLS_TemplateFilters_Detail
        Dim author As String = String.Empty
        Dim initials As String = String.Empty
        Dim user As String = String.Empty
        Try
            If Not [GLOBAL].CONFIG Is Nothing AndAlso [GLOBAL].CONFIG.SystemConnectionString.Trim <> String.Empty Then
                ' The two table names are selected as literal columns and read back from the
                ' returned row. They are only used if the query runs on the system connection and
                ' returns a row, so a failed or empty result stops the insert before any INSERT is
                ' built.
                querystring = "SELECT '" & GetHeaderTableName(bookName) & "' AS AUTHOR_DB, '" & GetDetailTableName(bookName) & "' AS USER_DB"
                Dim dtTiempo As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(querystring, [GLOBAL].CONFIG.SystemConnectionString)
                If Not dtTiempo Is Nothing Then
                    If dtTiempo.Rows.Count > 0 Then
                        ' The local named author holds the header table name and user holds the
                        ' detail table name. The names do not describe the values.
                        author = dtTiempo.Rows(0)("AUTHOR_DB").ToString.Trim
                        user = dtTiempo.Rows(0)("USER_DB").ToString.Trim
                        ' The AUTHOR column gets the current user's Iniciales only when a user
                        ' object exists with a non-blank Login. Otherwise an empty string is
                        ' stored.
                        If Not [GLOBAL].gUsuario Is Nothing Then
                            If [GLOBAL].gUsuario.Login.Trim <> String.Empty Then
                                initials = [GLOBAL].gUsuario.Iniciales
                            End If
                        End If

                        If author.Trim <> String.Empty AndAlso user.Trim <> String.Empty Then
                            querystring = ""
                            ' Mid(…, 1, 4000) and Mid(…, 1, 1000) cut the text to at most 4000 and
                            ' 1000 characters. For example, a 5000-character FilterSelection is
                            ' stored as its first 4000 characters. ModifiedQuery becomes the
                            ' literal 1 or 0.
                            querystring &= "INSERT INTO " & author & " " & _
                                            "(AUTHOR,TEMPLATEID,FILTERSELECTION,FILTERDESCRIPTION,MODIFIEDQUERY,BORN) " & _
                                            "VALUES('" & initials & "'," & Me.TemplateId & ",'" & Funciones.sqlEscape(Mid(Me.FilterSelection, 1, 4000)) & "','" & _
                                            Funciones.sqlEscape(Mid(Me.FilterDescription, 1, 1000)) & "'," & IIf(Me.ModifiedQuery, "1", "0") & _
                                            ",GETDATE());" & vbCrLf

                            If Not Me.FilterCollection Is Nothing Then
                                If Me.FilterCollection.Count > 0 Then
                                    For Each fc In Me.FilterCollection
                                        If Not fc Is Nothing Then

                                            ' Each detail row takes its ID from SCOPE_IDENTITY(),
                                            ' which is evaluated when that statement runs. The
                                            ' header INSERT must therefore stay first in the batch
                                            ' so the detail rows pick up the identity it produced.
                                            querystring &= "INSERT INTO " & user & " " & _
                                                            "(ID,AUTHOR,VARIABLENAME,CONCATENA,FIELDDESCRIPTION,FIELDNAME,FIELDBOOKTYPE,SECTIONTYPE," & _
                                                            "OPERATOR,DEFVALUE,ASK,ENVIROMENTVAR,FIELDHELPID,OBLIGATORIO,BORN) " & _
                                                            "VALUES(SCOPE_IDENTITY(),'" & initials & "','" & Funciones.sqlEscape(fc.VariableName) & "','" & Funciones.sqlEscape(fc.Concatena) & "','" & _
                                                            Funciones.sqlEscape(fc.FieldDescription) & "','" & Funciones.sqlEscape(fc.FieldName) & "','" & Funciones.sqlEscape(fc.FieldBookType) & "','" & _
                                                            Funciones.sqlEscape(fc.SectionType) & "','" & Funciones.sqlEscape(fc.Operator) & "','" & Funciones.sqlEscape(fc.DefValue) & "'," & IIf(fc.Ask, "1", "0") & "," & _
                                                            fc.EnvironmentVariable & "," & fc.FieldHelpId & "," & IIf(fc.Obligatorio, "1", "0") & ",GETDATE());" & vbCrLf
                                            fc = Nothing
                                        End If
                                    Next
                                End If
                            End If

                            ' The value returned is the largest ID in TemplateFilters_Sist, read
                            ' in the same batch right after the inserts.
                            querystring = querystring & " SELECT MAX(ID) FROM TemplateFilters_Sist;"
                            ' Wrapping the statements in BEGIN…END sends the header insert, the
                            ' detail inserts and the final SELECT as one command text.
                            querystring = "BEGIN " & querystring & " END;"
                            retval = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(querystring, [GLOBAL].CONFIG.SystemConnectionString)
                        Else
                            Console.WriteLine("Tablas inexistentes o sin permisos en Minetra.")
                        End If
                    Else
                        Console.WriteLine("Tablas inexistentes o sin permisos en Minetra.")
                    End If
                Else
                    Console.WriteLine("Tablas inexistentes o sin permisos en Minetra.")
                End If
            Else
                Console.WriteLine("La conexión a la Base de Datos no ha sido creada.")
            End If
        Catch ex As Exception
            Dim msjerror As String = String.Format("Error en la Inserción. Capa de Acceso a Datos. ({0})", ex.Message)
            Console.WriteLine(msjerror)
            Throw New Exception(msjerror)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Rewrites an existing filter. It updates the header row, deletes all detail rows with that ID
    ''' and re-inserts them from FilterCollection, all in one batch. FILTERDESCRIPTION and
    ''' TEMPLATEID are not part of the UPDATE, so changes to those properties are not saved here.
    ''' Missing configuration or empty table names only produce console messages. Exceptions are
    ''' logged and rethrown wrapped.
    ''' </summary>
    Public Function Update() As Integer
        Dim querystring As String
        Dim retval As Integer
        Dim fc As CLS_TemplateFilters_Detail
        Dim author As String = String.Empty
        Dim initials As String = String.Empty
        Dim user As String = String.Empty
        Try
            If Not [GLOBAL].CONFIG Is Nothing AndAlso [GLOBAL].CONFIG.SystemConnectionString.Trim <> String.Empty Then
                querystring = "SELECT '" & GetHeaderTableName(bookName) & "' AS AUTHOR_DB, '" & GetDetailTableName(bookName) & "' AS USER_DB"
                Dim dtTiempo As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(querystring, [GLOBAL].CONFIG.SystemConnectionString)
                If Not dtTiempo Is Nothing Then
                    If dtTiempo.Rows.Count > 0 Then
                        author = dtTiempo.Rows(0)("AUTHOR_DB").ToString.Trim
                        user = dtTiempo.Rows(0)("USER_DB").ToString.Trim
                        If Not [GLOBAL].gUsuario Is Nothing Then
                            If [GLOBAL].gUsuario.Login.Trim <> String.Empty Then
                                initials = [GLOBAL].gUsuario.Iniciales
                            End If
                        End If

                        If author.Trim <> String.Empty AndAlso user.Trim <> String.Empty Then
                            ' Every WHERE clause and the detail IDs use Math.Abs(FilterId), while
                            ' the SET clause writes FilterId as it is. With FilterId = -7, for
                            ' example, the row with ID 7 is matched and its ID column is set to
                            ' -7.
                            querystring = "SELECT ID FROM " & author & " WHERE ID = " & Math.Abs(Me.FilterId) & ";" & vbCrLf

                            querystring &= "UPDATE " & author & " SET " & _
                                          "AUTHOR = '" & initials & "',BORN = GETDATE()," & _
                                          "ID = " & Me.FilterId & "," & _
                                          "FILTERSELECTION = '" & Funciones.sqlEscape(Mid(Me.FilterSelection, 1, 4000)) & "'," & _
                                          "MODIFIEDQUERY = " & IIf(Me.ModifiedQuery, "1", "0") & _
                                          " WHERE ID = " & Math.Abs(Me.FilterId) & ";" & vbCrLf

                            ' All detail rows for the filter are deleted before the re-inserts.
                            ' When FilterCollection is Nothing or empty, the update therefore
                            ' leaves the filter with no detail rows at all.
                            querystring = querystring & "DELETE FROM " & user & _
                                          " WHERE ID = " & Math.Abs(Me.FilterId) & ";" & vbCrLf

                            If Not Me.FilterCollection Is Nothing Then
                                If Me.FilterCollection.Count > 0 Then
                                    For Each fc In Me.FilterCollection
                                        If Not fc Is Nothing Then

                                            ' The detail ID here is the absolute filter ID rather
                                            ' than SCOPE_IDENTITY(), because the header row
                                            ' already exists and keeps its ID.
                                            querystring &= "INSERT INTO " & user & " " & _
                                                            "(ID,AUTHOR,VARIABLENAME,CONCATENA,FIELDDESCRIPTION,FIELDNAME,FIELDBOOKTYPE,SECTIONTYPE," & _
                                                            "OPERATOR,DEFVALUE,ASK,ENVIROMENTVAR,FIELDHELPID,OBLIGATORIO,BORN) " & _
                                                            "VALUES(" & Math.Abs(Me.FilterId) & ", '" & initials & "','" & Funciones.sqlEscape(fc.VariableName) & "','" & Funciones.sqlEscape(fc.Concatena) & "','" & _
                                                            Funciones.sqlEscape(fc.FieldDescription) & "','" & Funciones.sqlEscape(fc.FieldName) & "','" & Funciones.sqlEscape(fc.FieldBookType) & "','" & _
                                                            Funciones.sqlEscape(fc.SectionType) & "','" & Funciones.sqlEscape(fc.Operator) & "','" & Funciones.sqlEscape(fc.DefValue) & "'," & IIf(fc.Ask, "1", "0") & "," & _
                                                            fc.EnvironmentVariable & "," & fc.FieldHelpId & ", " & IIf(fc.Obligatorio, "1", "0") & ",GETDATE());" & vbCrLf
                                            fc = Nothing
                                        End If
                                    Next
                                End If
                            End If

                            querystring = querystring & " SELECT 0;"
                            querystring = "BEGIN " & querystring & " END;"
                            retval = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(querystring, [GLOBAL].CONFIG.SystemConnectionString)
                        Else
                            Console.WriteLine("Tablas inexistentes o sin permisos en Minetra.")
                        End If
                    Else
                        Console.WriteLine("Tablas inexistentes o sin permisos en Minetra.")
                    End If
                Else
                    Console.WriteLine("Tablas inexistentes o sin permisos en Minetra.")
                End If
            Else
                Console.WriteLine("La conexión a la Base de Datos no ha sido creada.")
            End If
        Catch ex As Exception
            Dim msjerror As String = String.Format("Error en la Actualización. Capa de Acceso a Datos. ({0})", ex.Message)
            Console.WriteLine(msjerror)
            Throw New Exception(msjerror)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Fills the properties from the first header row returned by GetFilterEnc. A DBNull ID or
    ''' TEMPLATEID leaves the current value in place. Null text columns become empty strings through
    ''' ToString.
    ''' </summary>
    Private Sub LoadData(ByVal filterid As Integer)
        Try
            Dim dt As DataTable = GetFilterEnc(filterid)
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    If Not IsDBNull(dt.Rows(0)("ID")) Then
                        Me.FilterId = dt.Rows(0)("ID")
                    End If
                    If Not IsDBNull(dt.Rows(0)("TEMPLATEID")) Then
                        Me.TemplateId = dt.Rows(0)("TEMPLATEID")
                    End If
                    Me.FilterSelection = dt.Rows(0)("FILTERSELECTION").ToString.Trim
                    Me.FilterDescription = dt.Rows(0)("FILTERDESCRIPTION").ToString.Trim
                    If Not IsDBNull(dt.Rows(0)("MODIFIEDQUERY")) Then
                        ' MODIFIEDQUERY may come back either as a Boolean column or as a number.
                        ' For a numeric value, anything greater than 0 sets True; for example 2
                        ' gives True, while 0 or a negative number leaves the default False.
                        If GetType(Boolean).Equals(dt.Columns("MODIFIEDQUERY").DataType) Then
                            Me.ModifiedQuery = dt.Rows(0)("MODIFIEDQUERY")
                        ElseIf IsNumeric(dt.Rows(0)("MODIFIEDQUERY")) Then
                            If CInt(dt.Rows(0)("MODIFIEDQUERY")) > 0 Then
                                Me.ModifiedQuery = True
                            End If
                        End If
                    End If
                    ' The details are loaded with the ID that was requested, not with the ID read
                    ' from the row.
                    Me.FilterCollection = GetFilterCollection(filterid)
                Else
                    Console.WriteLine("Tablas inexistentes o sin permisos en Minetra.")
                End If
            Else
                Console.WriteLine("Tablas inexistentes o sin permisos en Minetra.")
            End If
        Catch ex As Exception
            ' Errors are only written to the console and not rethrown, which is why the loading
            ' constructor never fails.
            Console.WriteLine("Error en el método LoadData (" & ex.TargetSite.Name & "): " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns every column of the header rows whose ID equals filter_id, or an empty table when
    ''' none match. Unlike GetFilterDetail, it does not check the table name for blank before
    ''' querying. Any failure is rethrown with a wrapped message.
    ''' </summary>
    Public Shared Function GetFilterEnc(ByVal filter_id As Integer) As DataTable
        Dim querystring As String
        Dim dt As DataTable = Nothing
        Try
            querystring = Functions.GetHeaderTableName(bookName)
            Dim dttemp As DataTable = _
                            LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM " & querystring & " WHERE ID = " & CStr(filter_id) & " ORDER BY ID ASC", [GLOBAL].CONFIG.SystemConnectionString)
            dt = dttemp
        Catch ex As Exception
            Dim msjerror As String = String.Format("Error en el acceso a los datos del Filtro. ({0})", ex.Message)
            Console.WriteLine(msjerror)
            Throw New Exception(msjerror)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the detail rows sharing the filter's ID. A blank detail table name raises an
    ''' exception inside the Try, so the caller sees it wrapped a second time by the Catch.
    ''' </summary>
    Public Shared Function GetFilterDetail(ByVal filter_id As Integer) As DataTable
        Dim querystring As String
        Dim dt As DataTable = Nothing
        Try
            querystring = Functions.GetDetailTableName(bookName)
            If querystring.Trim <> String.Empty Then
                Dim dttemp As DataTable = _
                                LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT * FROM " & querystring & " WHERE ID = " & CStr(filter_id) & " ORDER BY ID ASC", [GLOBAL].CONFIG.SystemConnectionString)
                dt = dttemp
            Else
                Throw New Exception("Tablas inexistentes o sin permisos en Minetra.")
            End If
        Catch ex As Exception
            Dim msjerror As String = String.Format("Error en el acceso a los datos de la plantilla. ({0})", ex.Message)
            Console.WriteLine(msjerror)
            Throw New Exception(msjerror)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Converts each detail row into a CLS_TemplateFilters_Detail, trimming the text columns and
    ''' skipping DBNull in the ID, flag and numeric columns so those keep their defaults. It returns
    ''' Nothing rather than an empty list when there are no rows, and rethrows failures with a
    ''' wrapped message.
    ''' </summary>
    Public Shared Function GetFilterCollection(ByVal filter_id As Integer) As List(Of CLS_TemplateFilters_Detail)
        Dim col As List(Of CLS_TemplateFilters_Detail) = Nothing
        Try
            Dim d As DataTable = GetFilterDetail(filter_id)
            If Not d Is Nothing Then
                If d.Rows.Count > 0 Then
                    Dim lx As New List(Of CLS_TemplateFilters_Detail)
                    col = lx
                    For Each s As DataRow In d.Rows
                        Dim x As New CLS_TemplateFilters_Detail
                        With x
                            If Not IsDBNull(s("ID")) Then
                                .Id = s("ID")
                            End If
                            .VariableName = s("VARIABLENAME").ToString.Trim
                            .Concatena = s("CONCATENA").ToString.Trim
                            .FieldDescription = s("FIELDDESCRIPTION").ToString.Trim
                            .FieldName = s("FIELDNAME").ToString.Trim
                            .FieldBookType = s("FIELDBOOKTYPE").ToString.Trim
                            .SectionType = s("SECTIONTYPE").ToString.Trim
                            .Operator = s("OPERATOR").ToString.Trim
                            .DefValue = s("DEFVALUE").ToString.Trim
                            If Not IsDBNull(s("ASK")) Then .Ask = s("ASK")
                            If Not IsDBNull(s("OBLIGATORIO")) Then .Obligatorio = s("OBLIGATORIO")
                            If Not IsDBNull(s("ENVIROMENTVAR")) Then .EnvironmentVariable = s("ENVIROMENTVAR")
                            If Not IsDBNull(s("FIELDHELPID")) Then .FieldHelpId = s("FIELDHELPID")
                        End With
                        lx.Add(x)
                    Next
                End If
            End If
        Catch ex As Exception
            Dim msjerror As String = String.Format("Error en la creación de la Colección de Filtros. ({0})", ex.Message)
            Console.WriteLine(msjerror)
            Throw New Exception(msjerror)
        End Try
        Return col
    End Function
    ''' <summary>
    ''' Builds a single comparison text and returns an empty string if any argument is blank. STRING
    ''' or NUMBER with operator "=" and value BOB on field NAME gives NAME ='BOB', and with operator
    ''' CONTAIN gives NAME LIKE UPPER('%BOB%'). DATE gives NAME &gt; '2020-01-01' only when IsDate
    ''' accepts the value. Any other type places the value without quotes, as in QTY &gt; 5.
    ''' </summary>
    Private Shared Function CreateFilter(ByVal fieldbooktype As String, ByVal fieldasociate As String, _
                                         ByVal fieldoperator As String, ByVal fieldcompare As String) As String
        Dim cadena As String = String.Empty
        Dim retval As String = String.Empty
        Try
            If fieldbooktype.Trim <> String.Empty AndAlso fieldasociate.Trim <> String.Empty _
            AndAlso fieldoperator.Trim <> String.Empty AndAlso fieldcompare.Trim <> String.Empty Then
                Select Case fieldbooktype.ToString.Trim.ToUpper
                    Case "STRING", "NUMBER"
                        cadena &= fieldasociate.ToString.Trim & " " & _
                                  IIf(fieldoperator.ToString.Trim = "CONTAIN", "LIKE UPPER('%", fieldoperator.ToString.Trim & "'") & _
                                  fieldcompare.ToString.Trim & _
                                  IIf(fieldoperator.ToString.Trim = "CONTAIN", "%')", "'")
                    Case "DATE"
                        If IsDate(fieldcompare.Trim) Then
                            cadena = cadena & fieldasociate.ToString.Trim & " " & fieldoperator.ToString.Trim & _
                                            " '" & fieldcompare.ToString.Trim & "'"
                        End If
                    Case Else
                        cadena = cadena & fieldasociate.ToString.Trim & " " & fieldoperator.ToString.Trim & _
                                        " " & fieldcompare.ToString.Trim
                End Select
            End If
            retval = cadena
        Catch ex As Exception
            Dim msjerror As String = String.Format("Error en la Creación del Filtro. ({0})", ex.Message)
            Console.WriteLine(msjerror)
            Throw New Exception(msjerror)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Joins the usable entries of the array into one parenthesised condition. Entries that are
    ''' Nothing, or that have a blank FieldName, FieldBookType, Operator or DefValue, are skipped.
    ''' These four strings, and Concatena on any entry after the first kept one, must not be
    ''' Nothing, because the Trim calls would throw and the exception would be rethrown wrapped.
    ''' </summary>
    Friend Shared Function AssembleFilterSelection(ByVal collection() As CLS_TemplateFilters_Detail) As String
        Dim retval As String = String.Empty
        Dim cadena As String = String.Empty
        Try
            If Not collection Is Nothing AndAlso collection.Length > 0 Then
                For Each fd As CLS_TemplateFilters_Detail In collection
                    If Not fd Is Nothing Then
                        cadena = String.Empty
                        If fd.FieldName.Trim <> String.Empty AndAlso fd.FieldBookType.Trim <> String.Empty _
                        AndAlso fd.Operator.Trim <> String.Empty AndAlso fd.DefValue.Trim <> String.Empty Then
                            ' The type match here is trimmed and case-insensitive, but the DATE
                            ' check below compares FieldBookType exactly. A type of "date" or "
                            ' DATE" therefore falls into the last branch and its value is written
                            ' unquoted. The operator test against CONTAIN is also case-sensitive.
                            If fd.FieldBookType.Trim.ToUpper = "STRING" OrElse fd.FieldBookType.Trim.ToUpper = "NUMBER" Then
                                If fd.Operator = "CONTAIN" Then
                                    cadena = "UPPER(" & fd.FieldName & ") LIKE UPPER('%" & Funciones.sqlEscape(fd.DefValue) & "%')"
                                Else
                                    cadena = "UPPER(" & fd.FieldName & ") " & fd.Operator & " '" & Funciones.sqlEscape(fd.DefValue) & "'"
                                End If
                            ElseIf fd.FieldBookType = "DATE" Then
                                If IsDate(fd.DefValue) Then
                                    cadena = "UPPER(" & fd.FieldName & ") " & fd.Operator & " '" & fd.DefValue & "'"
                                End If
                            Else
                                cadena = "UPPER(" & fd.FieldName & ") " & fd.Operator & " " & fd.DefValue
                            End If
                        End If
                        ' The Concatena of the first kept entry is ignored. Each later entry is
                        ' joined to the text built so far with AND when its own Concatena is AND
                        ' (any case) and with OR otherwise. For example, NAME CONTAIN ab followed
                        ' by AGE NUMBER > 3 with Concatena AND gives (UPPER(NAME) LIKE
                        ' UPPER('%ab%') AND UPPER(AGE) > '3').
                        If cadena.Trim <> String.Empty Then
                            If retval.Trim = String.Empty Then
                                retval = retval & cadena
                            ElseIf fd.Concatena.Trim.ToUpper = "AND" Then
                                retval = retval & " AND " & cadena
                            Else
                                retval = retval & " OR " & cadena
                            End If
                        End If
                    End If
                Next

                If retval.Trim <> String.Empty Then
                    retval = "(" & retval & ")"
                End If
            End If
        Catch ex As Exception
            Dim msjerror As String = String.Format("Error en el Ensamblaje de la Selección del Filtro. ({0})", ex.Message)
            Console.WriteLine(msjerror)
            Throw New Exception(msjerror)
        End Try
        Return retval
    End Function
    ''' <summary>
    ''' Counts header rows that match the given template and filter IDs, have AUTHOR 'SIST', and
    ''' pass the PLANTILLAS_DET subquery on ASK = 1. It returns True for any count above zero. This
    ''' query runs on CONN_STRING_BOOK, while the other methods use SystemConnectionString. A blank
    ''' header table name returns False without querying.
    ''' </summary>
    Public Shared Function FilterisValidforTemplate(ByVal FilterId As Integer, _
                                                    ByVal TemplateId As Integer) As Boolean
        Dim ret As Boolean
        Dim tableheader As String
        Try
            tableheader = Functions.GetHeaderTableName(bookName)
            If Not String.IsNullOrEmpty(tableheader) Then
                Dim h As Integer
                h = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM " & tableheader & _
                                                      " WHERE TEMPLATEID = " & CStr(TemplateId) & _
                                                      " AND ID IN (SELECT TEMPLATEID FROM PLANTILLAS_DET" & _
                                                      " WHERE TEMPLATEID = " & CStr(TemplateId) & " AND ASK = 1) AND ID = " & CStr(FilterId) & _
                                                      " AND AUTHOR = 'SIST'", [GLOBAL].CONFIG.CONN_STRING_BOOK)
                If h > 0 Then
                    ret = True
                End If
            End If
        Catch ex As Exception
            Dim msjerror As String = String.Format("Error en la Validación del Filtro para la Plantilla. ({0})", ex.Message)
            Console.WriteLine(msjerror)
            Throw New Exception(msjerror)
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Query-by-example search. Each property of FilterCfg is compared with a freshly built default
    ''' instance, and only the properties that differ become criteria joined with AND. Default
    ''' values therefore cannot be searched for: FilterId or TemplateId 0, ModifiedQuery False, and
    ''' text that is blank after trimming. The method returns a fully loaded object per matching ID,
    ''' or Nothing when there are no matches.
    ''' </summary>
    Public Shared Function FindBy(ByVal FilterCfg As CLS_TemplateFilters) As List(Of CLS_TemplateFilters)

        Dim cadena, tableheader As String
        Dim dt As DataTable
        Dim ret As List(Of CLS_TemplateFilters) = Nothing

        cadena = String.Empty
        Try
            tableheader = Functions.GetHeaderTableName(bookName)
            If Not FilterCfg Is Nothing Then

                If Not tableheader Is Nothing AndAlso tableheader.Trim <> String.Empty Then
                    Dim cfg As New CLS_TemplateFilters()
                    With FilterCfg
                        ' The comparisons with the defaults ignore case and surrounding spaces,
                        ' but the LIKE patterns put % only in front, so the text criteria match
                        ' values that end with the given text. For example, FilterDescription ABC
                        ' with TemplateId 5 yields WHERE ( FILTERDESCRIPTION LIKE '%ABC' AND
                        ' TEMPLATEID = 5).
                        If .FilterDescription.Trim.ToUpper <> cfg.FilterDescription.Trim.ToUpper Then
                            If cadena.Trim = String.Empty Then
                                cadena = cadena & " FILTERDESCRIPTION LIKE '%" & Funciones.sqlEscape(.FilterDescription) & "'"
                            Else
                                cadena = cadena & " AND FILTERDESCRIPTION LIKE '%" & Funciones.sqlEscape(.FilterDescription) & "'"
                            End If
                        End If
                        If .FilterId <> cfg.FilterId Then
                            If cadena.Trim = String.Empty Then
                                cadena = cadena & " ID = " & CStr(.FilterId)
                            Else
                                cadena = cadena & " AND ID = " & CStr(.FilterId)
                            End If
                        End If
                        If .FilterSelection.Trim.ToUpper <> cfg.FilterSelection.Trim.ToUpper Then
                            If cadena.Trim = String.Empty Then
                                cadena = cadena & " FILTERSELECTION LIKE '%" & Funciones.sqlEscape(.FilterSelection) & "'"
                            Else
                                cadena = cadena & " AND FILTERSELECTION LIKE '%" & Funciones.sqlEscape(.FilterSelection) & "'"
                            End If
                        End If
                        If .ModifiedQuery <> cfg.ModifiedQuery Then
                            If cadena.Trim = String.Empty Then
                                cadena &= " MODIFIEDQUERY = " & _
                                         IIf(.ModifiedQuery, 1, 0)
                            Else
                                cadena &= " AND MODIFIEDQUERY = " & _
                                         IIf(.ModifiedQuery, 1, 0)
                            End If
                        End If
                        If .TemplateId <> cfg.TemplateId Then
                            If cadena.Trim = String.Empty Then
                                cadena = cadena & " TEMPLATEID = " & _
                                         CStr(.TemplateId)
                            Else
                                cadena = cadena & " AND TEMPLATEID = " & _
                                         CStr(.TemplateId)
                            End If
                        End If
                    End With

                    'se arma el criterio
                    If cadena.Trim <> String.Empty Then
                        cadena = " WHERE (" & cadena & ")"
                    Else
                        ' With no criteria at all, every header row whose TEMPLATEID is not null
                        ' is returned.
                        cadena = " WHERE (TEMPLATEID IS NOT NULL)"
                    End If

                    dt = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT ID FROM " & tableheader & _
                            cadena, [GLOBAL].CONFIG.SystemConnectionString)

                    If Not dt Is Nothing Then
                        If dt.Rows.Count > 0 Then
                            Dim col As New List(Of CLS_TemplateFilters)
                            For Each r As DataRow In dt.Rows
                                If Not IsDBNull(r("ID")) Then
                                    ' Each matching ID is loaded through the loading constructor,
                                    ' which runs its own header and detail queries. A filter that
                                    ' fails to load is still added, with default values.
                                    col.Add(New CLS_TemplateFilters(r("ID")))
                                End If
                            Next
                            ret = col
                        End If
                    End If
                Else
                    Throw New Exception("Tablas inexistentes o sin permisos en Minetra.")
                End If
            Else
                Throw New Exception("No se ha definido argumento de búsqueda.")
            End If
        Catch ex As Exception
            Console.WriteLine("Error en la Busqueda del Filtro. " & ex.Message)
            Throw ex
        End Try
        Return ret

    End Function
    ''' <summary>
    ''' Returns the ID, template, description, selection and ModifiedQuery columns of header rows
    ''' for the template that also pass the PLANTILLAS_DET subquery with ASK = 1, ordered by ID. It
    ''' returns Nothing when the header table name is Nothing or blank.
    ''' </summary>
    Public Shared Function GetSimpleHelpByTemplate(ByVal TemplateId As Integer) As DataTable
        Dim tableheader As String
        Dim dt As DataTable = Nothing
        Try
            tableheader = Functions.GetHeaderTableName(bookName)
            If Not tableheader Is Nothing Then
                If tableheader.Trim <> String.Empty Then
                    Dim dtx As DataTable = _
                            LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("SELECT ID,TEMPLATEID,FILTERDESCRIPTION,FILTERSELECTION,MODIFIEDQUERY FROM " & tableheader & _
                                                    " WHERE TEMPLATEID = " & CStr(TemplateId) & _
                                                    " AND ID IN (SELECT TEMPLATEID FROM PLANTILLAS_DET" & _
                                                    " WHERE TEMPLATEID = " & CStr(TemplateId) & " AND ASK = 1) ORDER BY ID ASC", [GLOBAL].CONFIG.SystemConnectionString)
                    dt = dtx
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("Error en el acceso a los datos del Filtro. " & ex.Message)
            Throw ex
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns every header row ordered by ID through SQLDisconectedSchema.ExecuteDatatable. It
    ''' returns Nothing when the header table name is Nothing or empty.
    ''' </summary>
    Public Shared Function GetSimpleHelpTable() As DataTable
        Dim tableheader As String
        Dim dt As DataTable = Nothing
        Try
            tableheader = Functions.GetHeaderTableName(bookName)
            If Not String.IsNullOrEmpty(tableheader) Then
                Dim dtx As DataTable = _
                            SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} ORDER BY ID ASC", tableheader), [GLOBAL].CONFIG.SystemConnectionString)
                dt = dtx
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Ocurrió un error en el tratamiento de la información.({0})", ex.Message))
            Throw ex
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Looks up a filter by exact description, after passing it through Funciones.sqlEscape. When
    ''' several rows share the description, the lowest ID wins because of the ascending order. The
    ''' result is 0 when nothing matches or the table name is empty.
    ''' </summary>
    Public Shared Function GetFilterId(ByVal FilterDescription As String) As Integer
        Dim result As Integer = 0
        Dim tableheader As String
        Dim dt As DataTable = Nothing
        Try
            tableheader = Functions.GetHeaderTableName(bookName)
            If Not String.IsNullOrEmpty(tableheader) Then
                Dim dtx As DataTable = _
                            SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} " & _
                                                                                "WHERE FILTERDESCRIPTION = '{1}'" & _
                                                                                " ORDER BY ID ASC", tableheader, Funciones.sqlEscape(FilterDescription)), [GLOBAL].CONFIG.SystemConnectionString)
                dt = dtx
            End If

            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    result = dt.Rows(0)("ID")
                End If
            End If
            Return result
        Catch ex As Exception
            Console.WriteLine(String.Format("Ocurrió un error en el tratamiento de la información.({0})", ex.Message))
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns header rows whose description matches the pattern ACTUALIZAR_PROYECTO_%, ordered by
    ''' ID, or Nothing when the table name is Nothing or empty. In SQL LIKE each underscore matches
    ''' any single character, so the pattern is wider than the literal prefix.
    ''' </summary>
    Public Shared Function GetSimpleHelpTableActualizarProyectobyBiblioteca() As DataTable
        Dim tableheader As String
        Dim dt As DataTable = Nothing
        Try
            tableheader = Functions.GetHeaderTableName(bookName)
            If Not String.IsNullOrEmpty(tableheader) Then
                Dim dtx As DataTable = _
                            SQLDisconectedSchema.ExecuteDatatable(String.Format("SELECT * FROM {0} where filterdescription like 'ACTUALIZAR_PROYECTO_%' ORDER BY ID ASC", tableheader), [GLOBAL].CONFIG.SystemConnectionString)
                dt = dtx
            End If
        Catch ex As Exception
            Console.WriteLine(String.Format("Ocurrió un error en el tratamiento de la información.({0})", ex.Message))
            Throw ex
        End Try
        Return dt
    End Function
#End Region


End Class
End Namespace
