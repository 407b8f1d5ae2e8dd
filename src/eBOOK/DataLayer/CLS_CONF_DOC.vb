' Maps one row of the CONF_DOC table to an object and builds the SQL text that reads, inserts,
' updates and deletes that row, running each statement through SqlHelper on
' CONFIG.SystemConnectionString unless a connection string is passed in. The keyed constructors
' fill the fields through Load, which copies the first matching row. Update, Delete and
' DeleteLogic target the row whose CVE_DOC equals m_cve_doc, so that key must be loaded or
' assigned first. The shared FindBy methods turn a template instance into a WHERE clause by
' comparing each property with a freshly constructed instance, so the field initializers also act
' as the "no filter" values.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.GLOBAL.TraceManager
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace eBOOK.DataLayer
    Public Class CLS_CONF_DOC


#Region "Campos privados"
        ''' <summary>
        ''' Key of the row this object stands for, used in the WHERE clause of Update, Delete and
        ''' DeleteLogic. Only Load and the Cve_Doc setter change it; Insert does not write the new
        ''' identity back here. Protected, so derived classes can read and set it directly.
        ''' </summary>
        Protected m_cve_doc As Integer
#End Region

#Region "Constructores"
        ''' <summary>
        ''' Leaves every field at its initializer value. FindBy and SimpleHelp_FindBy build one of
        ''' these as the baseline that a template is compared against.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' If no row has this key, every field keeps its initializer and m_cve_doc stays 0 rather
        ''' than taking the argument.
        ''' </summary>
        Public Sub New(ByVal Cve_Doc As Integer)
            MyBase.New()
            Load(Cve_Doc)
        End Sub

        ''' <summary>
        ''' The description is matched exactly after sqlEscape; when several rows share it, only the
        ''' first row returned is loaded.
        ''' </summary>
        Public Sub New(ByVal Desc_Doc As String)
            MyBase.New()
            Load(Desc_Doc)
        End Sub
#End Region

#Region "Propiedades"
        Public Property Cve_Doc() As Integer
            Get
                Return m_cve_doc
            End Get
            Set(ByVal Value As Integer)
                m_cve_doc = Value
            End Set
        End Property

        ''' <summary>
        ''' The backing field has no initializer, so a new object holds the enum member with
        ''' underlying value 0, and FindBy filters on tipo_doc only when the value differs from
        ''' that.
        ''' </summary>
        Public Property Tipo_Doc() As CLS_TemplateInfo.eType
            Get
                Return m_tipo_doc
            End Get
            Set(ByVal Value As CLS_TemplateInfo.eType)
                m_tipo_doc = Value
            End Set
        End Property
        Public Property Desc_Doc() As String
            Get
                Return m_desc_doc
            End Get
            Set(ByVal Value As String)
                m_desc_doc = Value
            End Set
        End Property
        Public Property Ult_Pasw() As String
            Get
                Return m_ult_pasw
            End Get
            Set(ByVal Value As String)
                m_ult_pasw = Value
            End Set
        End Property
        ''' <summary>
        ''' Filled by Load and usable as a FindBy filter, but neither GetInsertScript nor Update
        ''' writes ULT_ACC.
        ''' </summary>
        Public Property Ult_Acc() As Date
            Get
                Return m_ult_acc
            End Get
            Set(ByVal Value As Date)
                m_ult_acc = Value
            End Set
        End Property
        Public Property Alto_Pnlenc() As Integer
            Get
                Return m_alto_pnlenc
            End Get
            Set(ByVal Value As Integer)
                m_alto_pnlenc = Value
            End Set
        End Property
        Public Property Reporte() As String
            Get
                Return m_reporte
            End Get
            Set(ByVal Value As String)
                m_reporte = Value
            End Set
        End Property
        Public Property PlantillaPadre() As Integer
            Get
                Return m_plantilla_padre
            End Get
            Set(ByVal Value As Integer)
                m_plantilla_padre = Value
            End Set
        End Property
        Public Property Cve_Bloq() As Integer
            Get
                Return m_cve_bloq
            End Get
            Set(ByVal Value As Integer)
                m_cve_bloq = Value
            End Set
        End Property
        ''' <summary>
        ''' Starts as "A"; DeleteLogic writes "D" to the row. FindBy always adds this value to its
        ''' filter, whether or not it was changed.
        ''' </summary>
        Public Property Estatus() As Char
            Get
                Return m_estatus
            End Get
            Set(ByVal Value As Char)
                m_estatus = Value
            End Set
        End Property

        Public Property Common_Template() As Integer
            Get
                Return m_common_template
            End Get
            Set(ByVal Value As Integer)
                m_common_template = Value
            End Set
        End Property

        Public Property Version() As String
            Get
                Return m_version
            End Get
            Set(ByVal Value As String)
                m_version = Value
            End Set
        End Property
#End Region

#Region "Variables privadas"
        Private m_tipo_doc As CLS_TemplateInfo.eType
        Private m_desc_doc As String = String.Empty
        Private m_ult_pasw As String = String.Empty
        ''' <summary>
        ''' Today is read when the object is constructed, so the value is that date at midnight.
        ''' </summary>
        Private m_ult_acc As Date = Today
        ''' <summary>
        ''' Because FindBy treats a value equal to this initializer as "no filter", a template
        ''' cannot search for alto_pnlenc = 256: setting Alto_Pnlenc to 256 adds no condition, while
        ''' 300 adds "alto_pnlenc = 300".
        ''' </summary>
        Private m_alto_pnlenc As Integer = 256
        Private m_reporte As String = String.Empty
        Private m_plantilla_padre As Integer
        Private m_cve_bloq As Integer
        Private m_estatus As Char = "A"c
        Private m_common_template As Integer

        Private m_version As String = String.Empty
#End Region

#Region "Metodos Publicos"
        ''' <summary>
        ''' Values are inlined as literals; string columns pass through sqlEscape and are wrapped in
        ''' single quotes. CVE_DOC and ULT_ACC are left out of the column list. Overridable, and
        ''' Insert appends its identity query to whatever text an override returns.
        ''' </summary>
        Protected Friend Overridable Function GetInsertScript() As String
            Dim SQLString As String

            SQLString = "INSERT INTO CONF_DOC (" & _
                                    "TIPO_DOC, " & _
                                    "DESC_DOC, " & _
                                    "ULT_PASW, " & _
                                    "ALTO_PNLENC, " & _
                                    "REPORTE, " & _
                                    "PLANTILLA_PADRE, " & _
                                    "CVE_BLOQ, " & _
                                    "ESTATUS, " & _
                                    "COMMON_TEMPLATE, " & _
                                    "VERSION) VALUES (" & _
                              CInt(Me.Tipo_Doc()) & ", '" & _
                              sqlEscape(Me.Desc_Doc) & "', '" & _
                              sqlEscape(Me.Ult_Pasw) & "', " & _
                                        Me.Alto_Pnlenc() & ", '" & _
                                        sqlEscape(Me.Reporte) & "', " & _
                                        Me.PlantillaPadre() & ", " & _
                                        Me.Cve_Bloq() & ", '" & _
                                        Me.Estatus() & "', " & _
                                        Me.Common_Template() & ", '" & _
                                        sqlEscape(Me.Version) & "')"

            Return SQLString
        End Function

        Public Overridable Function Insert() As Integer
            Return Insert(CONFIG.SystemConnectionString)
        End Function

        Public Overridable Function Insert(ByVal ConnString As String) As Integer
            ' SCOPE_IDENTITY runs in the same batch as the INSERT, so it returns the identity
            ' value generated by this statement's scope; CInt converts the numeric result. The
            ' caller has to assign that value to Cve_Doc for Update or Delete to reach the new
            ' row.
            Dim SQLString As String = "{0} SELECT SCOPE_IDENTITY()"

            SQLString = String.Format(SQLString, GetInsertScript())

            Return CInt(SqlHelper.ExecuteScalar(SQLString, ConnString))
        End Function

        Public Overridable Function Update() As Integer
            Return Update(CONFIG.SystemConnectionString)
        End Function

        Public Overridable Function Update(ByVal ConnString As String) As Integer
            Dim SQLString As String
            Dim r As Integer

            ' Every column except CVE_DOC and ULT_ACC is overwritten with the current property
            ' values, so an object built with the empty constructor and only partly filled would
            ' write initializer values such as 256 and "A" over the stored ones; load the row
            ' first.
            SQLString = "UPDATE CONF_DOC set " & _
                                "TIPO_DOC = " & CInt(Me.Tipo_Doc()) & ", " & _
                                "DESC_DOC = '" & sqlEscape(Me.Desc_Doc()) & "', " & _
                                "ULT_PASW = '" & sqlEscape(Me.Ult_Pasw()) & "', " & _
                                "ALTO_PNLENC = " & Me.Alto_Pnlenc() & ", " & _
                                "REPORTE = '" & sqlEscape(Me.Reporte()) & "', " & _
                                "PLANTILLA_PADRE = " & Me.PlantillaPadre() & ", " & _
                                "CVE_BLOQ = " & Me.Cve_Bloq() & ", " & _
                                "ESTATUS = '" & CStr(Me.Estatus()) & "', " & _
                                "COMMON_TEMPLATE = " & Me.Common_Template() & ", " & _
                                "VERSION = '" & sqlEscape(Me.Version()) & "' " & _
                            "WHERE CVE_DOC = " & m_cve_doc

            r = CInt(SqlHelper.ExecuteScalar(SQLString, ConnString))

            Return r
        End Function

        Public Function Delete() As Integer
            ' Physically removes the row keyed by m_cve_doc.
            Dim SQLString As String = "Delete From CONF_DOC Where cve_doc = {0}"
            SQLString = String.Format(SQLString, m_cve_doc)

            Dim ret = SqlHelper.ExecuteScalar(SQLString, CONFIG.SystemConnectionString)
            Return -1
        End Function

        Public Function DeleteLogic() As Boolean
            ' Soft delete: the row stays in the table with ESTATUS "D". A FindBy template left at
            ' the default "A" no longer finds it, while GetSimpleHelpTable still lists it. This
            ' object's own Estatus is not changed.
            Dim SQLString As String = "UPDATE CONF_DOC SET ESTATUS = 'D' WHERE CVE_DOC = {0}"
            SQLString = String.Format(SQLString, m_cve_doc)

            Dim ret = SqlHelper.ExecuteScalar(SQLString, CONFIG.SystemConnectionString)
            Return True
        End Function

#End Region

#Region "Metodos Privados"
        Private Sub Load(ByVal Cve_Doc As Integer)
            ' A null table or zero rows leaves all fields at their current values without raising
            ' an error.
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * from CONF_DOC where CVE_DOC = {0}", Cve_Doc), CONFIG.SystemConnectionString)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    Me.Load(dt.Rows(0))
                End If
            End If
        End Sub

        Private Sub Load(ByVal Desc_Doc As String)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * from CONF_DOC where DESC_DOC = '{0}'", sqlEscape(Desc_Doc)), CONFIG.SystemConnectionString)
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    Me.Load(dt.Rows(0))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Numeric and date columns are assigned only when not DBNull, so a null keeps the field's
        ''' current value. String columns use ToString, which gives an empty string for DBNull, and
        ''' are trimmed.
        ''' </summary>
        Private Sub Load(ByVal row As DataRow)
            If row Is Nothing Then Throw New Exception("EL Row esperado es Nulo y no puede ser procesado")
            If Not IsDBNull(row("CVE_DOC")) Then m_cve_doc = CInt(row("CVE_DOC"))
            If Not IsDBNull(row("TIPO_DOC")) Then m_tipo_doc = CType(CInt(row("TIPO_DOC")), CLS_TemplateInfo.eType)
            m_desc_doc = row("DESC_DOC").ToString.Trim

            m_ult_pasw = row("ULT_PASW").ToString.Trim
            If Not IsDBNull(row("ULT_ACC")) Then m_ult_acc = CDate(row("ULT_ACC"))
            If Not IsDBNull(row("ALTO_PNLENC")) Then m_alto_pnlenc = CInt(row("ALTO_PNLENC"))
            m_reporte = row("REPORTE").ToString.Trim
            If Not IsDBNull(row("PLANTILLA_PADRE")) Then m_plantilla_padre = CInt(row("PLANTILLA_PADRE"))
            If Not IsDBNull(row("CVE_BLOQ")) Then m_cve_bloq = CInt(row("CVE_BLOQ"))
            ' CChar keeps only the first character of the trimmed text, so "AB" would load as "A".
            m_estatus = CChar(row("ESTATUS").ToString.Trim)
            If Not IsDBNull(row("COMMON_TEMPLATE")) Then m_common_template = CInt(row("COMMON_TEMPLATE"))
            m_version = row("VERSION").ToString.Trim
        End Sub
#End Region

#Region "Metodos Compartidos"
        ''' <summary>
        ''' Returns one fully loaded object per matching row, or Nothing when the template is null
        ''' or nothing matches. Only properties that differ from a new instance become conditions,
        ''' joined with "and". For example a template whose only change is Desc_Doc = "Factura"
        ''' produces WHERE desc_doc = '&lt;escaped Factura&gt;' and estatus = 'A'.
        ''' </summary>
        Public Shared Function FindBy(ByVal Template As CLS_CONF_DOC) As CLS_CONF_DOC()
            Dim dr As DataRow
            Dim ret() As CLS_CONF_DOC = Nothing
            Dim SQLWhere As String = String.Empty
            Try
                If Template IsNot Nothing Then
                    Dim Predefinida As New CLS_CONF_DOC
                    ' Each block prefixes " and " only when SQLWhere already holds a condition, so
                    ' the first condition added, whichever it is, starts the clause bare.
                    If Template.Alto_Pnlenc <> Predefinida.Alto_Pnlenc Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "alto_pnlenc = " & Template.Alto_Pnlenc
                        Else
                            SQLWhere = SQLWhere & " and alto_pnlenc = " & Template.Alto_Pnlenc
                        End If

                    End If
                    If Template.Common_Template <> Predefinida.Common_Template Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "common_template = " & Template.Common_Template
                        Else
                            SQLWhere = SQLWhere & " and common_template = " & Template.Common_Template
                        End If

                    End If
                    If Template.Cve_Bloq <> Predefinida.Cve_Bloq Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "cve_bloq = " & Template.Cve_Bloq
                        Else
                            SQLWhere = SQLWhere & " and cve_bloq = " & Template.Cve_Bloq
                        End If

                    End If
                    If Template.Cve_Doc <> Predefinida.Cve_Doc Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "cve_doc = " & Template.Cve_Doc
                        Else
                            SQLWhere = SQLWhere & " and cve_doc = " & Template.Cve_Doc
                        End If
                    End If

                    ' Comparison is trimmed and case-insensitive against the empty default, so a
                    ' blank or whitespace-only description adds no filter, while a non-blank one
                    ' is sent untrimmed after sqlEscape.
                    If Template.Desc_Doc.Trim.ToUpper <> Predefinida.Desc_Doc.Trim.ToUpper Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "desc_doc = '" & sqlEscape(Template.Desc_Doc) & "'"
                        Else
                            SQLWhere = SQLWhere & " and desc_doc = '" & sqlEscape(Template.Desc_Doc) & "'"
                        End If
                    End If
                    ' Added unconditionally, so every search is restricted to one status, "A"
                    ' unless the template sets another.
                    If SQLWhere.Trim = String.Empty Then
                        SQLWhere = SQLWhere & "estatus = '" & Template.Estatus & "'"
                    Else
                        SQLWhere = SQLWhere & " and estatus = '" & Template.Estatus & "'"
                    End If

                    If Template.PlantillaPadre <> Predefinida.PlantillaPadre Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "plantilla_padre = " & Template.PlantillaPadre
                        Else
                            SQLWhere = SQLWhere & " and plantilla_padre = " & Template.PlantillaPadre
                        End If
                    End If
                    If Template.Reporte.Trim.ToUpper <> Predefinida.Reporte.Trim.ToUpper Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "reporte = '" & sqlEscape(Template.Reporte) & "'"
                        Else
                            SQLWhere = SQLWhere & " and reporte = '" & sqlEscape(Template.Reporte) & "'"
                        End If
                    End If
                    If Template.Tipo_Doc <> Predefinida.Tipo_Doc Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "tipo_doc = " & CInt(Template.Tipo_Doc)
                        Else
                            SQLWhere = SQLWhere & " and tipo_doc = " & CInt(Template.Tipo_Doc)
                        End If
                    End If
                    ' Only a date other than today at midnight becomes a filter; it must equal the
                    ' stored value to the second in the yyyyMMdd HH:mm:ss text form.
                    If Template.Ult_Acc <> Predefinida.Ult_Acc Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "ult_acc = '" & Format(Template.Ult_Acc, "yyyyMMdd HH:mm:ss") & "'"
                        Else
                            SQLWhere = SQLWhere & " and ult_acc = '" & Format(Template.Ult_Acc, "yyyyMMdd HH:mm:ss") & "'"
                        End If
                    End If
                    If Template.Ult_Pasw.Trim.ToUpper <> Predefinida.Ult_Pasw.Trim.ToUpper Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "ult_pasw = '" & sqlEscape(Template.Ult_Pasw) & "'"
                        Else
                            SQLWhere = SQLWhere & " and ult_pasw = '" & sqlEscape(Template.Ult_Pasw) & "'"
                        End If
                    End If
                    ' Case-insensitive but, unlike the other string filters, not trimmed, so a
                    ' Version of "  " still becomes a condition.
                    If String.Compare(Template.Version, Predefinida.Version, True) <> 0 Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & String.Format("version = '{0}'", sqlEscape(Template.Version))
                        Else
                            SQLWhere = SQLWhere & String.Format(" and version = '{0}'", sqlEscape(Template.Version))
                        End If
                    End If
                    ' The estatus condition guarantees SQLWhere is non-empty at this point, so the
                    ' WHERE keyword is always added.
                    If SQLWhere.Trim <> String.Empty Then SQLWhere = " WHERE " & SQLWhere

                    Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT * from CONF_DOC " & SQLWhere, CONFIG.SystemConnectionString)
                    ' No rows yields Nothing rather than an empty array; callers must check for
                    ' Nothing.
                    If dt Is Nothing OrElse dt.Rows.Count <= 0 Then Exit Function

                    ' Starts from a zero-length array and grows it by one slot per row, preserving
                    ' earlier entries.
                    ReDim ret(-1)
                    For Each dr In dt.Rows
                        ReDim Preserve ret(ret.Length)
                        ' The key constructor runs its own SELECT, so n matches cost n extra
                        ' queries after the search.
                        ret(ret.Length - 1) = New CLS_CONF_DOC(CInt(dr("CVE_DOC")))
                    Next
                Else
                    ' A null template only writes a console message; ret stays Nothing.
                    Console.WriteLine("No se proporciono un objeto template")
                End If
            Catch ex As Exception
                ' The new exception carries the failing method's name and message but not the
                ' original exception as inner exception, so its stack trace is lost.
                Throw New Exception(String.Format("Error en {0}: {1}", ex.TargetSite.Name, ex.Message))
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' Builds the same WHERE clause as FindBy but selects only cve_doc and desc_doc and fills
        ''' lightweight objects from that result, without a query per row.
        ''' </summary>
        Public Shared Function SimpleHelp_FindBy(ByVal Template As CLS_CONF_DOC) As CLS_CONF_DOC()
            Dim dr As DataRow
            Dim ret() As CLS_CONF_DOC = Nothing
            Dim SQLWhere As String = String.Empty

            Try
                If Not Template Is Nothing Then
                    Dim Predefinida As New CLS_CONF_DOC
                    If Template.Alto_Pnlenc <> Predefinida.Alto_Pnlenc Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "alto_pnlenc = " & Template.Alto_Pnlenc
                        Else
                            SQLWhere = SQLWhere & " and alto_pnlenc = " & Template.Alto_Pnlenc
                        End If

                    End If
                    If Template.Common_Template <> Predefinida.Common_Template Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "common_template = " & Template.Common_Template
                        Else
                            SQLWhere = SQLWhere & " and common_template = " & Template.Common_Template
                        End If

                    End If
                    If Template.Cve_Bloq <> Predefinida.Cve_Bloq Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "cve_bloq = " & Template.Cve_Bloq
                        Else
                            SQLWhere = SQLWhere & " and cve_bloq = " & Template.Cve_Bloq
                        End If

                    End If
                    If Template.Cve_Doc <> Predefinida.Cve_Doc Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "cve_doc = " & Template.Cve_Doc
                        Else
                            SQLWhere = SQLWhere & " and cve_doc = " & Template.Cve_Doc
                        End If
                    End If

                    If Template.Desc_Doc.Trim.ToUpper <> Predefinida.Desc_Doc.Trim.ToUpper Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "desc_doc = '" & sqlEscape(Template.Desc_Doc) & "'"
                        Else
                            SQLWhere = SQLWhere & " and desc_doc = '" & sqlEscape(Template.Desc_Doc) & "'"
                        End If
                    End If
                    If SQLWhere.Trim = String.Empty Then
                        SQLWhere = SQLWhere & "estatus = '" & Template.Estatus & "'"
                    Else
                        SQLWhere = SQLWhere & " and estatus = '" & Template.Estatus & "'"
                    End If

                    If Template.PlantillaPadre <> Predefinida.PlantillaPadre Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "plantilla_padre = " & Template.PlantillaPadre
                        Else
                            SQLWhere = SQLWhere & " and plantilla_padre = " & Template.PlantillaPadre
                        End If
                    End If
                    If Template.Reporte.Trim.ToUpper <> Predefinida.Reporte.Trim.ToUpper Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "reporte = '" & sqlEscape(Template.Reporte) & "'"
                        Else
                            SQLWhere = SQLWhere & " and reporte = '" & sqlEscape(Template.Reporte) & "'"
                        End If
                    End If
                    If Template.Tipo_Doc <> Predefinida.Tipo_Doc Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "tipo_doc = " & CInt(Template.Tipo_Doc)
                        Else
                            SQLWhere = SQLWhere & " and tipo_doc = " & CInt(Template.Tipo_Doc)
                        End If
                    End If
                    If Template.Ult_Acc <> Predefinida.Ult_Acc Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & "ult_acc = '" & Format(Template.Ult_Acc, "yyyyMMdd HH:mm:ss") & "'"
                        Else
                            SQLWhere = SQLWhere & String.Format(" and ult_acc = '{0}'", Format(Template.Ult_Acc, "yyyyMMdd HH:mm:ss"))
                        End If
                    End If
                    If Template.Ult_Pasw.Trim.ToUpper <> Predefinida.Ult_Pasw.Trim.ToUpper Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & String.Format("ult_pasw = '{0}'", sqlEscape(Template.Ult_Pasw))
                        Else
                            SQLWhere = SQLWhere & String.Format(" and ult_pasw = '{0}'", sqlEscape(Template.Ult_Pasw))
                        End If
                    End If

                    If String.Compare(Template.Version, Predefinida.Version, True) <> 0 Then
                        If SQLWhere.Trim = String.Empty Then
                            SQLWhere = SQLWhere & String.Format("version = '{0}'", sqlEscape(Template.Version))
                        Else
                            SQLWhere = SQLWhere & String.Format(" and version = '{0}'", sqlEscape(Template.Version))
                        End If
                    End If

                    If SQLWhere.Trim <> String.Empty Then SQLWhere = " WHERE " & SQLWhere

                    ' Only two columns are fetched, which is why the objects below are filled by
                    ' hand instead of through the key constructor.
                    Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT cve_doc, desc_doc from CONF_DOC " & SQLWhere, CONFIG.SystemConnectionString)

                    If dt Is Nothing OrElse dt.Rows.Count <= 0 Then Exit Function

                    ReDim ret(-1)
                    For Each dr In dt.Rows
                        ReDim Preserve ret(ret.Length)
                        ' Properties other than Cve_Doc and Desc_Doc keep their initializer
                        ' values, so these objects should not be passed to Update.
                        ret(ret.Length - 1) = New CLS_CONF_DOC()
                        ret(ret.Length - 1).Cve_Doc = CInt(dr("CVE_DOC"))
                        ret(ret.Length - 1).Desc_Doc = dr("DESC_DOC").ToString.Trim
                    Next
                Else
                    Console.WriteLine("No se proporciono un objeto template")
                End If
            Catch ex As Exception
                ' Wraps like FindBy, with "(ayuda simple)" added to tell the two apart in the
                ' message.
                Throw New Exception(String.Format("Error en {0} (ayuda simple): {1}", ex.TargetSite.Name, ex.Message))
            End Try

            Return ret
        End Function

        ''' <summary>
        ''' Lists every key and description with no filter, including rows whose ESTATUS is "D".
        ''' </summary>
        Public Shared Function GetSimpleHelpTable() As DataTable
            Dim ret As DataTable = Nothing
            Try
                Dim dt As DataTable = SqlHelper.ExecuteDatatable("SELECT cve_doc, desc_doc from CONF_DOC", CONFIG.SystemConnectionString)
                ret = dt
            Catch ex As Exception
                Console.WriteLine("Error:" & ex.Message)
                ' The error is written to the console, then rethrown to the caller.
                Throw ex

            End Try

            Return ret
        End Function
#End Region

    End Class

End Namespace
