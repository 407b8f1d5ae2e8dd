' Maps one row of the CAT_AYUDACAPTURA table to an object and offers shared helpers around it. The
' Id constructor reads a single row through Carga. FindBy builds a filter from whichever
' properties of a sample object differ from a freshly constructed one, fetches the matching IDs,
' and loads each through that same constructor. GUARDAR_ and ACTUALIZAR_ run stored procedures on
' their own connection. DocumentisUsedinHelp checks whether any row refers to a given header table
' and Enc_Det value, and every database call uses CONFIG.SystemConnectionString.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums
Namespace eBOOK.DataLayer
Public Class CLS_IDRELACIONAL
    Public Property Id As Integer
    ''' <summary>
    ''' Text properties that start as String.Empty rather than Nothing let FindBy call Trim on the
    ''' default instance without a null check; Campo and TipoSec have no initializer and start as
    ''' Nothing.
    ''' </summary>
    Public Property Tab_Ayuda As String = String.Empty
    Public Property Campo_Ayuda As String = String.Empty
    Public Property Enc_DetAyuda As Integer
    ''' <summary>
    ''' Carga sets this to Multiple only for the text MULTIPLE; any other value, including a
    ''' database null, becomes Unique.
    ''' </summary>
    Public Property Tipo_Ayuda As ModEnums.HelpType
    Public Property Cve_Bloq As Integer
    Public Property Tab_Bloq As String = String.Empty
    Public Property Num_Doc As Integer
    Public Property TipoSec As String
    Public Property Enc_Det As Integer
    Public Property Campo As String
    Public Property Dato As Integer

    ''' <summary>
    ''' Leaves every property at its default; FindBy uses such an instance as the baseline that
    ''' marks a property as unset.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Loads the row whose ID matches; if none exists the object keeps its default values instead
    ''' of failing.
    ''' </summary>
    Public Sub New(Id As Integer)
        Carga(Id)
    End Sub

    Private Sub Carga(ByVal IdRegistro As Integer)
        Dim Resultado As DataTable
        Dim Registro As DataRow

        Try
            ' Only the first returned row is used; with an empty table or a Nothing result no
            ' property is touched.
            Resultado = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM CAT_AYUDACAPTURA WHERE ID={0}", IdRegistro), CONFIG.SystemConnectionString)

            If Not (Resultado Is Nothing) Then
                If Resultado.Rows.Count > 0 Then
                    Registro = Resultado.Rows(0)

                    ' Numeric columns are copied only when not DBNull, so a null leaves 0; text
                    ' columns go through ToString, which turns DBNull into an empty string before
                    ' trimming.
                    If Not IsDBNull(Registro("ID")) Then
                        Me.Id = Registro("ID")
                    End If

                    Me.Tab_Ayuda = Registro("Tab_Ayuda").ToString.Trim
                    Me.Campo_Ayuda = Registro("Campo_Ayuda").ToString.Trim
                    If Not IsDBNull(Registro("Enc_DetAyuda")) Then Me.Enc_DetAyuda = Registro("Enc_DetAyuda")

                    ' The comparison is trimmed and upper-cased, so ' multiple ' also counts as
                    ' Multiple.
                    If Not IsDBNull(Registro("Tipo_Ayuda")) AndAlso
                        Registro("Tipo_Ayuda").ToString.Trim.ToUpper = "MULTIPLE" Then

                        Me.Tipo_Ayuda = HelpType.Multiple
                    Else
                        Me.Tipo_Ayuda = HelpType.Unique
                    End If
                    If Not IsDBNull(Registro("Cve_Bloq")) Then Me.Cve_Bloq = Registro("Cve_Bloq")
                    Me.Tab_Bloq = Registro("Tab_Bloq").ToString.Trim
                    If Not IsDBNull(Registro("Num_Doc")) Then Me.Num_Doc = Registro("Num_Doc")
                    Me.TipoSec = Registro("TipoSec").ToString.Trim
                    If Not IsDBNull(Registro("Enc_Det")) Then Me.Enc_Det = Registro("Enc_Det")
                    Me.Campo = Registro("Campo").ToString.Trim
                    If Not IsDBNull(Registro("Dato")) Then Me.Dato = Registro("Dato")
                End If
            End If
        Catch ex As Exception
            ' The error is logged to the console and then rethrown, so callers of New(Id) still
            ' see the failure.
            System.Console.WriteLine("[class cat_ayudacaptura filter] Error loading record, exception raised: " & ex.Message)
            Throw ex
        End Try
    End Sub
    Public Shared Sub GUARDAR_(CVE_BLOQ As Integer, NUM_DOC As Integer)
        Dim conn As SqlConnection = Nothing
        Dim cmd As SqlCommand = Nothing

        Try
            conn = New SqlConnection(CONFIG.SystemConnectionString)
            conn.Open()
            cmd = New SqlCommand()
            cmd.Connection = conn
            ' CommandTimeout is measured in seconds.
            cmd.CommandTimeout = 99

            cmd.CommandText = "SP_CONSULTA_AYUDA"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@CVE_OPCION", CVE_BLOQ)
            cmd.Parameters.AddWithValue("@NUM_DOC", NUM_DOC)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            System.Console.WriteLine("[CATALOGO_AYUDASCAPTURA Class] Error to save, exception raised: " & ex.Message)
        Finally
            ' Finally runs on success and on error, closing the connection before disposing the
            ' command and then the connection.
            If conn IsNot Nothing Then conn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            If conn IsNot Nothing Then conn.Dispose()
        End Try
    End Sub
    Public Shared Sub ACTUALIZAR_(CVE_BLOQ As Integer, NUM_DOC As Integer, CVE_ENC As Integer)
        Dim conn As SqlConnection = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            conn = New SqlConnection(CONFIG.SystemConnectionString)
            conn.Open()
            cmd = New SqlCommand()
            cmd.Connection = conn
            cmd.CommandTimeout = 99

            cmd.CommandText = "SP_ACTUALIZAR_AYUDA"
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@CVE_BLOQ", CVE_BLOQ)
            cmd.Parameters.AddWithValue("@NUM_DOC", NUM_DOC)
            cmd.Parameters.AddWithValue("@CVE_ENC", CVE_ENC)

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            System.Console.WriteLine("[CATALOGO_AYUDASCAPTURA Class] Error to save, exception raised: " & ex.Message)
        Finally
            If conn IsNot Nothing Then conn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            If conn IsNot Nothing Then conn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Query by example: every property of IdRelacional that differs from a new default instance
    ''' adds one condition, the conditions are joined with OR, and each matching ID is loaded as a
    ''' full object. Example: Campo='X' and Cve_Bloq=3 build ' AND CAMPO='X' OR CVE_BLOQ=3', which
    ''' becomes ' AND (CAMPO='X' OR CVE_BLOQ=3)'. Returns Nothing, not an empty list, when no row
    ''' matches, and throws when the argument is Nothing.
    ''' </summary>
    Public Shared Function FindBy(ByVal IdRelacional As CLS_IDRELACIONAL) As List(Of CLS_IDRELACIONAL)
        Dim strWhere As String = String.Empty
        Dim result As DataTable

        Try
            'afinar el filtro
            If Not IdRelacional Is Nothing Then
                Dim BriefRec As New CLS_IDRELACIONAL
                Dim Deta As CLS_IDRELACIONAL = IdRelacional
                Dim Brief As CLS_IDRELACIONAL = BriefRec

                ' Campo may be Nothing on either side, so If(...) substitutes an empty string
                ' before trimming; the match is case-insensitive and an empty Campo adds no
                ' condition.
                If If(BriefRec.Campo, String.Empty).Trim.ToUpper = If(Deta.Campo, String.Empty).Trim.ToUpper Then
                    ' Se recoge los datos originales.
                Else
                    ' The first condition gets a leading ' AND ' and every later one ' OR '; the
                    ' five-character prefix is stripped again after all fields are checked.
                    If strWhere.Trim = String.Empty Then
                        ' Single quotes are doubled so the value stays inside the SQL string
                        ' literal.
                        strWhere = strWhere & " AND CAMPO='" & Deta.Campo.Replace("'", "''") & "'"
                    Else
                        strWhere = strWhere & " OR CAMPO='" & Deta.Campo.Replace("'", "''") & "'"
                    End If
                End If

                If BriefRec.Campo_Ayuda.Trim.ToUpper = Deta.Campo_Ayuda.Trim.ToUpper Then
                    ' Se recoge los datos originales.
                Else
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND CAMPO_AYUDA='" & Deta.Campo_Ayuda.Replace("'", "''") & "'"
                    Else
                        strWhere = strWhere & " OR CAMPO_AYUDA='" & Deta.Campo_Ayuda.Replace("'", "''") & "'"
                    End If
                End If

                ' For numeric fields 0 equals the default, so it cannot be searched for; for
                ' instance Cve_Bloq=0 adds no condition.
                If BriefRec.Cve_Bloq <> Deta.Cve_Bloq Then
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND CVE_BLOQ=" & Deta.Cve_Bloq
                    Else
                        strWhere = strWhere & " OR CVE_BLOQ=" & Deta.Cve_Bloq
                    End If
                End If

                If BriefRec.Dato <> Deta.Dato Then
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND DATO=" & Deta.Dato
                    Else
                        strWhere = strWhere & " OR DATO=" & Deta.Dato
                    End If
                End If

                If BriefRec.Enc_Det <> Deta.Enc_Det Then
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND ENC_DET=" & Deta.Enc_Det
                    Else
                        strWhere = strWhere & " OR ENC_DET=" & Deta.Enc_Det
                    End If
                End If

                If BriefRec.Enc_DetAyuda <> Deta.Enc_DetAyuda Then
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND ENC_DETAYUDA=" & Deta.Enc_DetAyuda
                    Else
                        strWhere = strWhere & " OR ENC_DETAYUDA=" & Deta.Enc_DetAyuda
                    End If
                End If

                If BriefRec.Id <> Deta.Id Then
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND ID=" & Deta.Id
                    Else
                        strWhere = strWhere & " OR ID=" & Deta.Id
                    End If
                End If

                If BriefRec.Num_Doc <> Deta.Num_Doc Then
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND NUM_DOC=" & Deta.Num_Doc
                    Else
                        strWhere = strWhere & " OR NUM_DOC=" & Deta.Num_Doc
                    End If
                End If

                If BriefRec.Tab_Ayuda.Trim.ToUpper = Deta.Tab_Ayuda.Trim.ToUpper Then
                    ' Se recoge los datos originales.
                Else
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND TAB_AYUDA='" & Deta.Tab_Ayuda.Replace("'", "''") & "'"
                    Else
                        strWhere = strWhere & " OR TAB_AYUDA='" & Deta.Tab_Ayuda.Replace("'", "''") & "'"
                    End If
                End If

                If BriefRec.Tab_Bloq.Trim.ToUpper = Deta.Tab_Bloq.Trim.ToUpper Then
                    ' Se recoge los datos originales.
                Else
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND TAB_BLOQ='" & Deta.Tab_Bloq.Replace("'", "''") & "'"
                    Else
                        strWhere = strWhere & " OR TAB_BLOQ='" & Deta.Tab_Bloq.Replace("'", "''") & "'"
                    End If
                End If

                If BriefRec.Tipo_Ayuda <> Deta.Tipo_Ayuda Then
                    If strWhere.Trim = String.Empty Then
                        ' Multiple is written as 'MULTIPLE'; any other value is written as the
                        ' quoted text 'NULL', not as an SQL null. A value equal to the enum's
                        ' default adds no condition.
                        strWhere = strWhere & " AND TIPO_AYUDA='" & IIf(Deta.Tipo_Ayuda = HelpType.Multiple, "MULTIPLE", "NULL") & "'"
                    Else
                        strWhere = strWhere & " OR TIPO_AYUDA='" & IIf(Deta.Tipo_Ayuda = HelpType.Multiple, "MULTIPLE", "NULL") & "'"
                    End If
                End If

                ' VB string comparison treats Nothing and an empty string as equal, so an unset
                ' TipoSec adds no condition and Replace is only reached for a non-empty value.
                If BriefRec.TipoSec <> Deta.TipoSec Then
                    If strWhere.Trim = String.Empty Then
                        strWhere = strWhere & " AND TIPOSEC='" & Deta.TipoSec.Replace("'", "''") & "'"
                    Else
                        strWhere = strWhere & " OR TIPOSEC='" & Deta.TipoSec.Replace("'", "''") & "'"
                    End If
                End If

                ' Mid is 1-based, so starting at position 6 drops the leading ' AND ' of the first
                ' condition. With no condition at all the filter becomes ' AND 1 = 0', so an
                ' all-default sample matches nothing instead of the whole table.
                strWhere = IIf(strWhere.Trim = String.Empty, " AND 1 = 0",
                             " AND (" & Mid(strWhere, 6) & ")")

                ' Only IDs are selected; each is then reloaded through the Id constructor, costing
                ' one extra query per matching row.
                result = SqlHelper.ExecuteDatatable("SELECT ID FROM CAT_AYUDACAPTURA WHERE 1=1" & strWhere, CONFIG.SystemConnectionString)

                If Not (result Is Nothing) AndAlso result.Rows.Count > 0 Then
                    Dim Lista As New List(Of CLS_IDRELACIONAL)

                    For Each row As DataRow In result.Rows
                        ' Rows whose ID is null are skipped.
                        If Not IsDBNull(row("ID")) Then Lista.Add(New CLS_IDRELACIONAL(row("ID")))
                    Next

                    Return Lista
                Else
                    ' Execution then leaves the Try without reaching a Return, so the function
                    ' yields Nothing.
                    Deta = Nothing
                End If
            Else
                Throw New Exception("[Catalogo_AyudasCaptura class] El objeto IdRelacional no debe ser nulo.")
            End If
        Catch ex As Exception
            System.Console.WriteLine("[Catalogo_AyudasCaptura Class] " & ex.Message)
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one row has TIPOSEC equal to the given header table name and
    ''' ENC_DET equal to Enc_Det. A Nothing or blank name, or an Enc_Det of 0 or less, raises an
    ''' exception, which is logged and rethrown.
    ''' </summary>
    Public Shared Function DocumentisUsedinHelp(ByVal HeaderTablename As String, ByVal Enc_Det As Integer) As Boolean
        Try
            If HeaderTablename IsNot Nothing AndAlso
               HeaderTablename.Trim <> String.Empty AndAlso
               Enc_Det > 0 Then

                ' TOP 1 1 yields 1 when a row exists; when no row exists the scalar is empty and
                ' CInt(Nothing) is 0, so the result is False.
                If CInt(SqlHelper.ExecuteScalar("SELECT TOP 1 1 FROM CAT_AYUDACAPTURA WHERE TIPOSEC='" &
                                        HeaderTablename.Replace("'", "''") & "' AND ENC_DET=" & Enc_Det, CONFIG.SystemConnectionString)) = 1 Then

                    Return True
                Else
                    Return False
                End If
            Else
                Throw New Exception("[Catalogo_AyudasCaptura class] Los parámetros de búsqueda no son válidos.")
            End If
        Catch ex As Exception
            System.Console.WriteLine("[Catalogo_AyudasCaptura Class] " & ex.Message)
            Throw ex
        End Try
    End Function
End Class
End Namespace
