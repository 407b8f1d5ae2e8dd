' Maps one field definition of a document template between a database row and a set of properties,
' and builds the SQL text that inserts, updates, deletes and searches such rows. An instance is
' filled in one of two ways: from an id, which runs a query and passes the first row on to
' GetData(Row), or straight from a DataRow. Both constructors first clear the inherited default
' value and display format. Insert and Update wrap the text from GetInsertScript or
' GetUpdateScript and run it with DataAccess.SqlHelper.ExecuteScalar, on
' CONFIG.SystemConnectionString unless the caller passes another connection string. FindBy and
' SimpleHelp_FindBy treat a caller-filled instance as a search example, in which every property
' that differs from a freshly built instance becomes one criterion. Each method writes failures to
' the console and rethrows them as a new Exception.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace eBOOK.DataLayer
''' <summary>
''' Besides the properties declared here, the scripts and loaders also use members inherited from
''' CLS_BaseTemplateField: m_Cve_Doc, m_Tipo_Sec, m_Unico, m_Nombre, m_DefValue, m_DisplayFormat,
''' m_EnvironmentVariable, ActualizaChecka and the two function parameter strings. Both sets must
''' hold the intended values before any script is built, because each builder reads all of them at
''' once.
''' </summary>
Public Class CLS_DOC_GRL01
    Inherits CLS_BaseTemplateField
    ''' <summary>
    ''' This constructor runs no query, so every property keeps its declared default. FindBy and
    ''' SimpleHelp_FindBy rely on that when they use such an instance as the blank reference. VB
    ''' still calls the base constructor implicitly before these two assignments, so the two
    ''' inherited fields end up empty even if the base class set them to something else.
    ''' </summary>
    Public Sub New()
        m_DefValue = String.Empty
        m_DisplayFormat = String.Empty
    End Sub

    ''' <summary>
    ''' Loads by id. The inherited text fields are cleared first, then GetData(Integer) overwrites
    ''' them from the database. If the query returns no row, the object silently keeps its defaults,
    ''' so a caller cannot tell a missing id from a row whose values all equal the defaults.
    ''' </summary>
    Public Sub New(ByVal Id_Grl01 As Integer)
        MyBase.New()
        m_DefValue = String.Empty
        m_DisplayFormat = String.Empty
        Call GetData(Id_Grl01)
    End Sub

    ''' <summary>
    ''' Builds the object from a row that was already fetched, as FindBy does for each result. A
    ''' Nothing row makes GetData(Row) throw, and that error reaches the caller of this constructor.
    ''' </summary>
    Public Sub New(ByVal Row As DataRow)
        MyBase.New()
        m_DefValue = String.Empty
        m_DisplayFormat = String.Empty
        Call GetData(Row)
    End Sub

    ''' <summary>
    ''' Row id. It is embedded in Delete and in the first GetUpdateScript overload. It stays 0 until
    ''' loaded, and FindBy treats 0 as meaning no id criterion.
    ''' </summary>
    Public Property Id_Dato01 As Integer

    Public Property Dato_Gen As String = String.Empty

    ''' <summary>
    ''' One-character flags like this one default to '0'. FindBy adds a condition for a flag only
    ''' when it holds some other character.
    ''' </summary>
    Public Property F_Obs As Char = "0"c

    Public Property C_Dato As Integer

    Public Property O_Dato As Char = "0"c

    ''' <summary>
    ''' Coord_X and Coord_Y default to 0, so a search for position 0 on either axis adds no
    ''' criterion.
    ''' </summary>
    Public Property Coord_X As Short

    Public Property Coord_Y As Short

    ''' <summary>
    ''' Defaults to 50. Because FindBy compares against a new instance, a search example with
    ''' Longitud = 50 adds no length condition, while 49 or 51 would.
    ''' </summary>
    Public Property Longitud As Short = 50

    ''' <summary>
    ''' Defaults to 0. It is written as a number and, in SimpleHelp_FindBy results, is one of the
    ''' few columns read back, under an IsDBNull guard.
    ''' </summary>
    Public Property Idx_Tab As Short

    ''' <summary>
    ''' Defaults to 112. It has the same FindBy consequence as Longitud: a Width of exactly 112
    ''' never becomes a criterion.
    ''' </summary>
    Public Property Width As Short = 112
    Public Property Nom_Col As String = String.Empty

    Public Property Cmp_Padre As String = String.Empty

    Public Property Cmp_Filtro As String = String.Empty

    ''' <summary>
    ''' Plantilla and Tab_Bng are integers that default to 0 and are embedded in the scripts as
    ''' plain numbers.
    ''' </summary>
    Public Property Plantilla As Integer
    Public Property Cmp_Binding As String = String.Empty
    ''' <summary>
    ''' Llave, Oculto, SoloLectura and FuncionAutomatica share one default value. GetData replaces
    ''' it only when the column holds non-blank text, so a blank column leaves this default in place
    ''' rather than an empty string. FindBy also compares against this same default.
    ''' </summary>
    Public Property Llave As String = p.a(-941430352)
    Public Property Tab_Bng As Integer
    Public Property Oculto As String = p.a(-941430352)
    Public Property Multiple As Char = "0"c
    Public Property SoloLectura As String = p.a(-941430352)
    Public Property CmpBase As Char = "0"c
    Public Property Rel_Def As Char = "0"c
    Public Property Documentacion As String = String.Empty
    Public Property ValidacionEsp As String = String.Empty
    Public Property FuncionEsp As String = String.Empty
    Public Property FuncionAutomatica As String = p.a(-941430352)
    ''' <summary>
    ''' Written to SQL as 1 or 0 through IIf and read back with CBool, so the column must hold
    ''' something CBool accepts.
    ''' </summary>
    Public Property HourType As Boolean = False
    Public Property Multilinea As Boolean
    ''' <summary>
    ''' Page_Index defaults to 0. It is written in the insert text and the first half of every
    ''' update text, but it is not in the second half of any update text.
    ''' </summary>
    Public Property Page_Index As Integer


    ''' <summary>
    ''' Declared as Short rather than Boolean, so it is written to SQL as its number and compared
    ''' numerically in FindBy. For example, a value of 2 is embedded as 2, not collapsed to 1.
    ''' </summary>
    Public Property Field_is_Email As Short
#Region "Insert"
    ''' <summary>
    ''' Concatenates every property into the insert text in a fixed order that the surrounding
    ''' literal pieces depend on. Adding or moving a value means changing the piece next to it as
    ''' well. Strings pass through ModFunciones.sqlEscape, while numbers and Char flags are embedded
    ''' as their text. HourType and Multilinea become 1 or 0, and ActualizaChecka becomes S or N.
    ''' The function is Overridable, so a derived class can hand Insert a different script.
    ''' </summary>
    Protected Friend Overridable Function GetInsertScript() As String
        Try

            ' Example: with HourType True, Multilinea False and F_Obs left at its default, those
            ' slots read 1, 0 and 0. m_DefValue is passed through CStr before escaping, so any
            ' value it holds is turned to text first.
            Dim SQL As String = p.a(-941445421) & m_Cve_Doc & p.a(-941388396) & ModFunciones.sqlEscape(
            Me.Dato_Gen) & p.a(-941389452) & Me.F_Obs & p.a(-941388318) & Me.C_Dato & p.a(-941388396) & Me.O_Dato _
            & p.a(-941388318) & Me.Coord_X & p.a(-941382249) & Me.Coord_Y & p.a(-941388396) & m_Tipo_Sec & p.a(-941388318) & Me.Longitud _
                                & p.a(-941382249) & Me.Idx_Tab & p.a(-941382249) & Me.Width & p.a(-941388396) & ModFunciones.sqlEscape(Me.Nom_Col) & p.a(-941389452) _
                                & ModFunciones.sqlEscape(Me.Cmp_Padre) & p.a(-941389452) & ModFunciones.sqlEscape(Me.Cmp_Filtro) & p.a(-941388318) & Me.Plantilla & p.a(-941388396) _
                                & ModFunciones.sqlEscape(Me.Cmp_Binding) & p.a(-941389452) & ModFunciones.sqlEscape(Me.Llave) & p.a(-941388318) & Me.Tab_Bng & p.a(-941388396) & ModFunciones.sqlEscape(Me.Oculto) & p.a(-941389452) _
                                & m_Unico & p.a(-941389452) & Me.Multiple & p.a(-941389452) & ModFunciones.sqlEscape(Me.SoloLectura) & p.a(-941389452) & Me.CmpBase & p.a(-941389452) & Me.Rel_Def & p.a(-941389452) _
                                & ModFunciones.sqlEscape(m_Nombre) & p.a(-941389452) & ModFunciones.sqlEscape(Me.Documentacion) & p.a(-941389452) & ModFunciones.sqlEscape(Me.ValidacionEsp) _
                                & p.a(-941389452) & ModFunciones.sqlEscape(Me.FuncionEsp) & p.a(-941389452) & ModFunciones.sqlEscape(Me.FuncionAutomatica) & p.a(-941389452) & ModFunciones.sqlEscape(CStr(m_DefValue)) _
                                & p.a(-941388318) & IIf(Me.HourType, 1, 0) & p.a(-941382249) & IIf(Me.Multilinea, 1, 0) & p.a(-941382249) & Me.Field_is_Email & p.a(-941382249) & Me.Page_Index & p.a(-941382249) & m_EnvironmentVariable & p.a(-941388396) &
                                ModFunciones.sqlEscape(Me.m_DisplayFormat) & p.a(-941389452) & IIf(Me.ActualizaChecka, "S", "N") & p.a(-941389452) & ModFunciones.sqlEscape(Me.FunctionInParameters) & p.a(-941389452) & ModFunciones.sqlEscape(Me.FunctionOutParameters) & p.a(-941402481)

            Return SQL

        Catch ex As Exception
            ' Every catch in this class follows this pattern. The new exception carries only the
            ' formatted message, and the original is not attached as InnerException, so the stack
            ' trace of the real failure appears only in the console line.
            Dim Msg = String.Format(p.a(-941445950), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that uses CONFIG.SystemConnectionString.
    ''' </summary>
    Public Function Insert() As Integer
        Return Insert(CONFIG.SystemConnectionString)
    End Function

    Public Function Insert(ByVal ConnString As String) As Integer
        Try
            ' The insert script is placed inside a format string, so the batch that runs is that
            ' wrapper around the script. Whatever single value comes back is decided by the
            ' wrapper text, not by GetInsertScript.
            Dim SQL As String = String.Format(p.a(-941423360), Me.GetInsertScript)
            ' CInt converts the scalar the batch returns. A DBNull result raises
            ' InvalidCastException, which the catch below rewraps with its own message.
            Return CInt(DataAccess.SqlHelper.ExecuteScalar(SQL, ConnString))
        Catch ex As Exception
            Dim Msg = String.Format(p.a(-941445831), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
#End Region
#Region "Update"
    ''' <summary>
    ''' Builds two statements in one string. The first writes every property, including
    ''' m_EnvironmentVariable, m_DisplayFormat and the function parameter strings. After a
    ''' separating piece, the second writes a subset of the same values followed by m_Nombre,
    ''' m_Tipo_Sec and Id_Dato01. Id_Dato01 is embedded in both halves, so on an object that was
    ''' never loaded it goes in as 0.
    ''' </summary>
    Public Function GetUpdateScript() As String
        Try

            ' This first overload is the only one whose first statement embeds
            ' m_EnvironmentVariable. Its second statement leaves out m_DefValue, which the other
            ' two overloads include. Coordinates, Idx_Tab, Width, Nom_Col, Plantilla, Oculto,
            ' SoloLectura, CmpBase and Page_Index appear only in the first statement.
            Dim SQL As String = p.a(-941445863) & m_Cve_Doc & p.a(-941445775) & ModFunciones.sqlEscape(Me.Dato_Gen) & p.a(-941445820) & Me.F_Obs & p.a(-941445719) & Me.C_Dato & p.a(-941445698) & Me.O_Dato &
            p.a(-941441736) & Me.Coord_X & p.a(-941441780) & Me.Coord_Y & p.a(-941441775) & m_Tipo_Sec & p.a(-941445757) & Me.Longitud & p.a(-941445738) & Me.Idx_Tab & p.a(-941441720) & Me.Width &
            p.a(-941441697) & ModFunciones.sqlEscape(Me.Nom_Col) & p.a(-941441629) & ModFunciones.sqlEscape(Me.Cmp_Padre) & p.a(-941441612) & ModFunciones.sqlEscape(Me.Cmp_Filtro) & p.a(-941441636) & Me.Plantilla &
            p.a(-941441562) & ModFunciones.sqlEscape(Me.Cmp_Binding) & p.a(-941441586) & ModFunciones.sqlEscape(Me.Llave) & p.a(-941441581) & Me.Tab_Bng & p.a(-941445637) & ModFunciones.sqlEscape(Me.Oculto) &
            p.a(-941444529) & m_Unico & p.a(-941445688) & Me.Multiple & p.a(-941444516) & ModFunciones.sqlEscape(Me.SoloLectura) & p.a(-941444421) & Me.CmpBase & p.a(-941444466) & Me.Rel_Def &
            p.a(-941444463) & ModFunciones.sqlEscape(m_Nombre) & p.a(-941444379) & ModFunciones.sqlEscape(Me.Documentacion) & p.a(-941444414) & ModFunciones.sqlEscape(Me.ValidacionEsp) &
            p.a(-941444305) & ModFunciones.sqlEscape(Me.FuncionEsp) & p.a(-941444297) & ModFunciones.sqlEscape(Me.FuncionAutomatica) & p.a(-941442237) & ModFunciones.sqlEscape(CStr(m_DefValue)) &
            p.a(-941445678) & IIf(Me.HourType, 1, 0) & p.a(-941448667) & IIf(Me.Multilinea, 1, 0) & p.a(-941448689) & Me.Field_is_Email & p.a(-941448683) & Me.Page_Index &
            p.a(-941442161) & m_EnvironmentVariable & p.a(-941444240) & ModFunciones.sqlEscape(Me.m_DisplayFormat) & p.a(-941444260) & ModFunciones.sqlEscape(Me.FunctionInParameters) &
            p.a(-941444176) & ModFunciones.sqlEscape(Me.FunctionOutParameters) & p.a(-941448577) & Me.Id_Dato01 & p.a(-941432227) & p.a(-941401245) &
            p.a(-941448636) & ModFunciones.sqlEscape(Me.Dato_Gen) & p.a(-941448526) & Me.Longitud & p.a(-941448571) & Me.O_Dato & p.a(-941448556) & Me.C_Dato &
            p.a(-941445045) & ModFunciones.sqlEscape(Me.Cmp_Padre) & p.a(-941445027) & ModFunciones.sqlEscape(Me.Cmp_Filtro) & p.a(-941444955) & ModFunciones.sqlEscape(Me.Cmp_Binding) &
            p.a(-941444980) & ModFunciones.sqlEscape(Me.Llave) & p.a(-941444975) & Me.Tab_Bng & p.a(-941448455) & m_Unico & p.a(-941448497) & Me.Multiple & p.a(-941444850) & Me.Rel_Def &
            p.a(-941444846) & ModFunciones.sqlEscape(Me.Documentacion) & p.a(-941444744) & ModFunciones.sqlEscape(Me.ValidacionEsp) & p.a(-941444795) & ModFunciones.sqlEscape(Me.FuncionEsp) &
            p.a(-941444691) & ModFunciones.sqlEscape(Me.FuncionAutomatica) & p.a(-941448495) & IIf(Me.HourType, 1, 0) & p.a(-941448667) & IIf(Me.Multilinea, 1, 0) & p.a(-941448689) & Me.Field_is_Email &
            p.a(-941448412) & ModFunciones.sqlEscape(Me.FunctionInParameters) & p.a(-941444176) & ModFunciones.sqlEscape(Me.FunctionOutParameters) &
            p.a(-941444722) & ModFunciones.sqlEscape(m_Nombre) & p.a(-941444715) & m_Tipo_Sec & p.a(-941448423) & Me.Id_Dato01 & p.a(-941448289) & p.a(-941401245)


            Return SQL

        Catch ex As Exception
            ' All three update builders share this message template, so a console line alone does
            ' not say which overload failed.
            Dim Msg = String.Format(p.a(-941448213), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function

    ''' <summary>
    ''' Same two-statement layout as the parameterless overload, except that TemplateId, SectionType
    ''' and FieldName are embedded at the end of both statements in place of Id_Dato01. Id_Dato01
    ''' does not appear in this text at all. SectionType and FieldName are escaped, while TemplateId
    ''' goes in as a number.
    ''' </summary>
    Public Function GetUpdateScript(ByVal TemplateId As Integer, ByVal SectionType As String, ByVal FieldName As String) As String
        Try

            ' The second statement here does include m_DefValue, placed after FuncionAutomatica.
            ' Any change to that order must be matched in the literal pieces around it.
            Dim SQL As String = p.a(-941445863) & m_Cve_Doc & p.a(-941445775) & ModFunciones.sqlEscape(Me.Dato_Gen) & p.a(-941445820) & Me.F_Obs & p.a(-941445719) & Me.C_Dato & p.a(-941445698) & Me.O_Dato &
            p.a(-941441736) & Me.Coord_X & p.a(-941441780) & Me.Coord_Y & p.a(-941441775) & m_Tipo_Sec & p.a(-941445757) & Me.Longitud & p.a(-941445738) & Me.Idx_Tab & p.a(-941441720) & Me.Width &
            p.a(-941441697) & ModFunciones.sqlEscape(Me.Nom_Col) & p.a(-941441629) & ModFunciones.sqlEscape(Me.Cmp_Padre) & p.a(-941441612) & ModFunciones.sqlEscape(Me.Cmp_Filtro) & p.a(-941441636) & Me.Plantilla &
            p.a(-941441562) & ModFunciones.sqlEscape(Me.Cmp_Binding) & p.a(-941441586) & ModFunciones.sqlEscape(Me.Llave) & p.a(-941441581) & Me.Tab_Bng & p.a(-941445637) & ModFunciones.sqlEscape(Me.Oculto) &
            p.a(-941444529) & m_Unico & p.a(-941445688) & Me.Multiple & p.a(-941444516) & ModFunciones.sqlEscape(Me.SoloLectura) & p.a(-941444421) & Me.CmpBase & p.a(-941444466) & Me.Rel_Def &
            p.a(-941444463) & ModFunciones.sqlEscape(m_Nombre) & p.a(-941444379) & ModFunciones.sqlEscape(Me.Documentacion) & p.a(-941444414) & ModFunciones.sqlEscape(Me.ValidacionEsp) &
            p.a(-941444305) & ModFunciones.sqlEscape(Me.FuncionEsp) & p.a(-941444297) & ModFunciones.sqlEscape(Me.FuncionAutomatica) & p.a(-941442237) & ModFunciones.sqlEscape(CStr(m_DefValue)) &
            p.a(-941445678) & IIf(Me.HourType, 1, 0) & p.a(-941448667) & IIf(Me.Multilinea, 1, 0) & p.a(-941448689) & Me.Field_is_Email & p.a(-941448683) & Me.Page_Index &
            p.a(-941444240) & ModFunciones.sqlEscape(Me.m_DisplayFormat) & p.a(-941444260) & ModFunciones.sqlEscape(Me.FunctionInParameters) &
            p.a(-941444176) & ModFunciones.sqlEscape(Me.FunctionOutParameters) & p.a(-941426158) & TemplateId & p.a(-941448254) & ModFunciones.sqlEscape(SectionType) &
            p.a(-941449174) & ModFunciones.sqlEscape(FieldName) & p.a(-941445085) & p.a(-941401245) &
            p.a(-941448636) & ModFunciones.sqlEscape(Me.Dato_Gen) & p.a(-941448526) & Me.Longitud & p.a(-941448571) & Me.O_Dato & p.a(-941448556) & Me.C_Dato &
            p.a(-941445045) & ModFunciones.sqlEscape(Me.Cmp_Padre) & p.a(-941445027) & ModFunciones.sqlEscape(Me.Cmp_Filtro) & p.a(-941444955) & ModFunciones.sqlEscape(Me.Cmp_Binding) &
            p.a(-941444980) & ModFunciones.sqlEscape(Me.Llave) & p.a(-941444975) & Me.Tab_Bng & p.a(-941448455) & m_Unico & p.a(-941448497) & Me.Multiple & p.a(-941444850) & Me.Rel_Def &
            p.a(-941444846) & ModFunciones.sqlEscape(Me.Documentacion) & p.a(-941444744) & ModFunciones.sqlEscape(Me.ValidacionEsp) & p.a(-941444795) & ModFunciones.sqlEscape(Me.FuncionEsp) &
            p.a(-941444691) & ModFunciones.sqlEscape(Me.FuncionAutomatica) & p.a(-941449165) & ModFunciones.sqlEscape(CStr(m_DefValue)) &
            p.a(-941448495) & IIf(Me.HourType, 1, 0) & p.a(-941448667) & IIf(Me.Multilinea, 1, 0) & p.a(-941448689) & Me.Field_is_Email &
            p.a(-941448412) & ModFunciones.sqlEscape(Me.FunctionInParameters) & p.a(-941444176) & ModFunciones.sqlEscape(Me.FunctionOutParameters) &
            p.a(-941444722) & ModFunciones.sqlEscape(m_Nombre) & p.a(-941444715) & m_Tipo_Sec & p.a(-941449211) & TemplateId & p.a(-941448254) & ModFunciones.sqlEscape(SectionType) &
            p.a(-941449174) & ModFunciones.sqlEscape(FieldName) & p.a(-941449083) & p.a(-941401245)


            Return SQL

        Catch ex As Exception
            Dim Msg = String.Format(p.a(-941448213), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function

    ''' <summary>
    ''' Produces the same text as the three-argument overload, except that two further fixed pieces
    ''' follow FieldName in each of the two statements.
    ''' </summary>
    Public Function GetUpdateScript(ByVal TemplateId As Integer, ByVal SectionType As String, ByVal FieldName As String, ByVal byCheckaModule As Boolean) As String
        Try

            Dim SQL As String = p.a(-941445863) & m_Cve_Doc & p.a(-941445775) & ModFunciones.sqlEscape(Me.Dato_Gen) & p.a(-941445820) & Me.F_Obs & p.a(-941445719) & Me.C_Dato & p.a(-941445698) & Me.O_Dato &
            p.a(-941441736) & Me.Coord_X & p.a(-941441780) & Me.Coord_Y & p.a(-941441775) & m_Tipo_Sec & p.a(-941445757) & Me.Longitud & p.a(-941445738) & Me.Idx_Tab & p.a(-941441720) & Me.Width &
            p.a(-941441697) & ModFunciones.sqlEscape(Me.Nom_Col) & p.a(-941441629) & ModFunciones.sqlEscape(Me.Cmp_Padre) & p.a(-941441612) & ModFunciones.sqlEscape(Me.Cmp_Filtro) & p.a(-941441636) & Me.Plantilla &
            p.a(-941441562) & ModFunciones.sqlEscape(Me.Cmp_Binding) & p.a(-941441586) & ModFunciones.sqlEscape(Me.Llave) & p.a(-941441581) & Me.Tab_Bng & p.a(-941445637) & ModFunciones.sqlEscape(Me.Oculto) &
            p.a(-941444529) & m_Unico & p.a(-941445688) & Me.Multiple & p.a(-941444516) & ModFunciones.sqlEscape(Me.SoloLectura) & p.a(-941444421) & Me.CmpBase & p.a(-941444466) & Me.Rel_Def &
            p.a(-941444463) & ModFunciones.sqlEscape(m_Nombre) & p.a(-941444379) & ModFunciones.sqlEscape(Me.Documentacion) & p.a(-941444414) & ModFunciones.sqlEscape(Me.ValidacionEsp) &
            p.a(-941444305) & ModFunciones.sqlEscape(Me.FuncionEsp) & p.a(-941444297) & ModFunciones.sqlEscape(Me.FuncionAutomatica) & p.a(-941442237) & ModFunciones.sqlEscape(CStr(m_DefValue)) &
            p.a(-941445678) & IIf(Me.HourType, 1, 0) & p.a(-941448667) & IIf(Me.Multilinea, 1, 0) & p.a(-941448689) & Me.Field_is_Email & p.a(-941448683) & Me.Page_Index &
            p.a(-941444240) & ModFunciones.sqlEscape(Me.m_DisplayFormat) & p.a(-941444260) & ModFunciones.sqlEscape(Me.FunctionInParameters) &
            p.a(-941444176) & ModFunciones.sqlEscape(Me.FunctionOutParameters) & p.a(-941426158) & TemplateId & p.a(-941448254) & ModFunciones.sqlEscape(SectionType) &
            p.a(-941449174) & ModFunciones.sqlEscape(FieldName) & p.a(-941382651) & p.a(-941443418) & p.a(-941432227) & p.a(-941401245) &
            p.a(-941448636) & ModFunciones.sqlEscape(Me.Dato_Gen) & p.a(-941448526) & Me.Longitud & p.a(-941448571) & Me.O_Dato & p.a(-941448556) & Me.C_Dato &
            p.a(-941445045) & ModFunciones.sqlEscape(Me.Cmp_Padre) & p.a(-941445027) & ModFunciones.sqlEscape(Me.Cmp_Filtro) & p.a(-941444955) & ModFunciones.sqlEscape(Me.Cmp_Binding) &
            p.a(-941444980) & ModFunciones.sqlEscape(Me.Llave) & p.a(-941444975) & Me.Tab_Bng & p.a(-941448455) & m_Unico & p.a(-941448497) & Me.Multiple & p.a(-941444850) & Me.Rel_Def &
            p.a(-941444846) & ModFunciones.sqlEscape(Me.Documentacion) & p.a(-941444744) & ModFunciones.sqlEscape(Me.ValidacionEsp) & p.a(-941444795) & ModFunciones.sqlEscape(Me.FuncionEsp) &
            p.a(-941444691) & ModFunciones.sqlEscape(Me.FuncionAutomatica) & p.a(-941449165) & ModFunciones.sqlEscape(CStr(m_DefValue)) &
            p.a(-941448495) & IIf(Me.HourType, 1, 0) & p.a(-941448667) & IIf(Me.Multilinea, 1, 0) & p.a(-941448689) & Me.Field_is_Email &
            p.a(-941448412) & ModFunciones.sqlEscape(Me.FunctionInParameters) & p.a(-941444176) & ModFunciones.sqlEscape(Me.FunctionOutParameters) &
            p.a(-941444722) & ModFunciones.sqlEscape(m_Nombre) & p.a(-941444715) & m_Tipo_Sec & p.a(-941449211) & TemplateId & p.a(-941448254) & ModFunciones.sqlEscape(SectionType) &
            p.a(-941449174) & ModFunciones.sqlEscape(FieldName) & p.a(-941382651) & p.a(-941443418) & p.a(-941448289) & p.a(-941401245)


            Return SQL

        Catch ex As Exception
            Dim Msg = String.Format(p.a(-941448213), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
    ''' <summary>
    ''' Convenience overload that uses CONFIG.SystemConnectionString.
    ''' </summary>
    Public Function Update() As Integer
        Return Update(CONFIG.SystemConnectionString)
    End Function

    Public Function Update(ByVal ConnString As String) As Integer
        Try
            ' Update always uses the parameterless GetUpdateScript, so this path embeds Id_Dato01
            ' and never the template, section and field-name form. One more piece is appended
            ' after both statements, and the batch's scalar is returned through CInt.
            Dim SQL As String = Me.GetUpdateScript & p.a(-941443438)
            Return CInt(DataAccess.SqlHelper.ExecuteScalar(SQL, ConnString))
        Catch ex As Exception
            ' Same log-and-rethrow handling as Insert. A failure inside GetUpdateScript is wrapped
            ' twice, once there and once here.
            Dim Msg = String.Format(p.a(-941449072), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
#End Region
#Region "Delete"
    ''' <summary>
    ''' Builds the delete text from Id_Dato01 alone and always runs it on
    ''' CONFIG.SystemConnectionString; there is no overload that takes a connection string. An
    ''' unloaded object sends 0 as the id.
    ''' </summary>
    Public Function Delete() As Integer
        Dim sql As String = String.Format(p.a(-941448976), Me.Id_Dato01)
        Try
            Return CInt(DataAccess.SqlHelper.ExecuteScalar(sql, CONFIG.SystemConnectionString))
        Catch ex As Exception
            Dim Msg = String.Format(p.a(-941448959), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
#End Region
#Region "Obtener"

    Private Sub GetData(ByVal Id_DatoGen As Integer)
        Try
            ' The id is appended directly after the select text. Because it is an Integer, no
            ' escaping step is involved.
            Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(p.a(-941448863) & Id_DatoGen, CONFIG.SystemConnectionString)
            If Not dt Is Nothing Then
                ' Only the first row is used. Extra rows are ignored, and zero rows leave the
                ' object unchanged without an error.
                If dt.Rows.Count > 0 Then
                    Call GetData(dt.Rows(0))
                End If
            End If
        Catch ex As Exception
            ' Errors raised inside GetData(Row) are caught again here, so their message ends up
            ' formatted twice, once by each catch.
            Dim Msg = String.Format(p.a(-941448874), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Sub

    ''' <summary>
    ''' Copies one row into the properties using three patterns. Numeric columns are guarded with
    ''' IsDBNull, so a null keeps the current value. Char columns and some text columns are assigned
    ''' only when the text is non-blank. The other text columns are always assigned, so a null
    ''' becomes an empty string, because DBNull.ToString returns String.Empty. Every column read
    ''' here must exist in the row; otherwise the indexer throws and the catch rewraps the error.
    ''' </summary>
    Private Sub GetData(ByVal Row As DataRow)
        Try

            If Not Row Is Nothing Then
                ' Id_Dato01 and m_Cve_Doc keep their previous values when their columns are null.
                If Not IsDBNull(Row(p.a(-941448779))) Then Me.Id_Dato01 = CInt(Row(p.a(-941448779)))
                If Not IsDBNull(Row(p.a(-941425828))) Then Me.m_Cve_Doc = CInt(Row(p.a(-941425828)))
                ' Dato_Gen is assigned without a guard, so a null column clears it to an empty
                ' string.
                Me.Dato_Gen = Row(p.a(-941448827)).ToString.Trim()
                ' CChar keeps only the first character of the trimmed text; for example, SX
                ' becomes S. A blank column leaves the default '0'.
                If Row(p.a(-941448810)).ToString.Trim() <> String.Empty Then Me.F_Obs = CChar(Row(p.a(-941448810)).ToString.Trim())
                If Not IsDBNull(Row(p.a(-941448734))) Then Me.C_Dato = CInt(Row(p.a(-941448734)))
                If Row(p.a(-941448707)).ToString.Trim() <> String.Empty Then Me.O_Dato = CChar(Row(p.a(-941448707)).ToString.Trim())
                ' CShort throws OverflowException for values outside -32768 to 32767, for example
                ' 40000. That aborts the whole load through the catch, and no later column is
                ' read.
                If Not IsDBNull(Row(p.a(-941444054))) Then Me.Coord_X = CShort(Row(p.a(-941444054)))
                If Not IsDBNull(Row(p.a(-941444060))) Then Me.Coord_Y = CShort(Row(p.a(-941444060)))
                ' The section type is assigned without a blank check, so it always comes from the
                ' row.
                Me.m_Tipo_Sec = CChar(Row(p.a(-941444042)).ToString.Trim())
                If Not IsDBNull(Row(p.a(-941448760))) Then Me.Longitud = CShort(Row(p.a(-941448760)))
                If Not IsDBNull(Row(p.a(-941444089))) Then Me.Idx_Tab = CShort(Row(p.a(-941444089)))
                If Not IsDBNull(Row(p.a(-941444079))) Then Me.Width = CShort(Row(p.a(-941444079)))
                ' Nom_Col, Cmp_Padre, Cmp_Filtro and Cmp_Binding are assigned unconditionally and
                ' become empty strings when their columns are null.
                Me.Nom_Col = Row(p.a(-941448743)).ToString.Trim()
                Me.Cmp_Padre = Row(p.a(-941443987)).ToString.Trim()
                Me.Cmp_Filtro = Row(p.a(-941443971)).ToString.Trim()
                If Not IsDBNull(Row(p.a(-941447637))) Then Me.Plantilla = CInt(Row(p.a(-941447637)))
                Me.Cmp_Binding = Row(p.a(-941444020)).ToString.Trim()
                ' Assigned only when the text is non-blank, so a blank column keeps the declared
                ' default instead of clearing it. This matters to FindBy, which compares against
                ' that same default.
                If Row(p.a(-941444014)).ToString.Trim() <> String.Empty Then Me.Llave = Row(p.a(-941444014)).ToString.Trim()
                If Not IsDBNull(Row(p.a(-941443922))) Then Me.Tab_Bng = CInt(Row(p.a(-941443922)))
                If Row(p.a(-941443959)).ToString.Trim() <> String.Empty Then Me.Oculto = Row(p.a(-941443959)).ToString.Trim()
                ' The comparison uses the trimmed, upper-cased text, so a lower-case value with
                ' surrounding spaces matches the same constant. ActualizaChecka is only ever set
                ' to True here and never reset, so otherwise it keeps whatever the base class gave
                ' it.
                If Row(p.a(-941443964)).ToString.Trim().ToUpper = p.a(-941432563) Then Me.ActualizaChecka = True
                ' m_Unico, Multiple, CmpBase and Rel_Def take the first character of non-blank
                ' text and keep their defaults otherwise.
                If Row(p.a(-941443901)).ToString.Trim() <> String.Empty Then Me.m_Unico = CChar(Row(p.a(-941443901)).ToString.Trim())
                If Row(p.a(-941447621)).ToString.Trim() <> String.Empty Then Me.Multiple = CChar(Row(p.a(-941447621)).ToString.Trim())
                If Row(p.a(-941443873)).ToString.Trim() <> String.Empty Then Me.SoloLectura = Row(p.a(-941443873)).ToString.Trim()
                If Row(p.a(-941443795)).ToString.Trim() <> String.Empty Then Me.CmpBase = CChar(Row(p.a(-941443795)).ToString.Trim())
                If Row(p.a(-941443777)).ToString.Trim() <> String.Empty Then Me.Rel_Def = CChar(Row(p.a(-941443777)).ToString.Trim())
                Me.m_Nombre = Row(p.a(-941384347)).ToString.Trim()
                Me.Documentacion = Row(p.a(-941443831)).ToString.Trim()
                Me.ValidacionEsp = Row(p.a(-941443811)).ToString.Trim()
                Me.FuncionEsp = Row(p.a(-941443743)).ToString.Trim()
                If Row(p.a(-941443728)).ToString.Trim() <> String.Empty Then Me.FuncionAutomatica = Row(p.a(-941443728)).ToString.Trim()
                ' The default value is stored as trimmed text. The scripts read it back through
                ' CStr, and FindBy compares it through ToString.
                Me.m_DefValue = Row(p.a(-941443752)).ToString.Trim()
                ' CBool accepts bit or numeric columns, and any nonzero number reads as True. A
                ' text column would need to hold True or False to convert.
                If Not IsDBNull(Row(p.a(-941447628))) Then Me.HourType = CBool(Row(p.a(-941447628)))
                If Not IsDBNull(Row(p.a(-941447675))) Then Me.Multilinea = CBool(Row(p.a(-941447675)))
                ' The email indicator is read as a Short, so a value beyond the Short range fails
                ' the load like the coordinates do.
                If Not IsDBNull(Row(p.a(-941447660))) Then Me.Field_is_Email = CShort(Row(p.a(-941447660)))
                If Not IsDBNull(Row(p.a(-941443671))) Then Me.Page_Index = CInt(Row(p.a(-941443671)))
                ' The environment value is read as an Integer. Only the first GetUpdateScript
                ' overload and the insert text write it back.
                If Not IsDBNull(Row(p.a(-941439579))) Then m_EnvironmentVariable = CInt(Row(p.a(-941439579)))
                ' The display format and both function parameter strings are always overwritten.
                ' The empty values set by the constructor survive only when the row holds nothing
                ' for them.
                Me.m_DisplayFormat = Row(p.a(-941443656)).ToString.Trim()
                Me.FunctionInParameters = Row(p.a(-941443700)).ToString.Trim()
                Me.FunctionOutParameters = Row(p.a(-941443607)).ToString.Trim()

            Else
                ' A Nothing row is treated as an error here, unlike an empty result in
                ' GetData(Integer), which is skipped silently.
                Throw New Exception(p.a(-941447553))
            End If
        Catch ex As Exception
            Dim Msg = String.Format(p.a(-941448874), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Sub

    ''' <summary>
    ''' Query-by-example search. A CLS_DOC_GRL01 built without arguments is the blank template, and
    ''' each property of Dato that differs from it adds one condition. The first condition uses a
    ''' leading piece and each later one a joining piece, chosen by whether SQL is still empty. Text
    ''' properties are compared trimmed and upper-cased, so abc with a trailing space and ABC count
    ''' as equal and add nothing. The function returns Nothing when Dato is Nothing or the query
    ''' yields no rows, never an empty array.
    ''' </summary>
    Public Shared Function FindBy(ByVal Dato As CLS_DOC_GRL01) As CLS_DOC_GRL01()
        Dim SQL As String = String.Empty
        Try

            If Not Dato Is Nothing Then
                ' Building this blank instance runs no query, so the comparison baseline is just
                ' the declared defaults plus whatever the base class initialises.
                Dim DATOTMP As New CLS_DOC_GRL01

                ' Example: if Dato has C_Dato = 7 and Coord_X = 3, with everything else at its
                ' default, this branch finds SQL empty and adds the leading form with 7. The
                ' Coord_X check later finds SQL non-empty and adds the joining form with 3. A
                ' C_Dato of 0 can never be searched for.
                If Not Dato.C_Dato = DATOTMP.C_Dato Then 'ID DEL DOCUMENTO
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447502) & Dato.C_Dato
                    Else
                        SQL &= p.a(-941447550) & Dato.C_Dato
                    End If
                End If

                ' The test compares trimmed upper-case text, but the value sent is the escaped
                ' original, with its case and spaces unchanged.
                If Dato.Cmp_Binding.Trim.ToUpper <> DATOTMP.Cmp_Binding.Trim.ToUpper Then 'NOMBRE DEL OBJETO
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447531) & ModFunciones.sqlEscape(Dato.Cmp_Binding) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447425) & ModFunciones.sqlEscape(Dato.Cmp_Binding) & p.a(-941382651)
                    End If
                End If

                If Dato.Cmp_Filtro.Trim.ToUpper <> DATOTMP.Cmp_Filtro.Trim.ToUpper Then 'NOMBRE DEL OBJETO
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447484) & ModFunciones.sqlEscape(Dato.Cmp_Filtro) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447377) & ModFunciones.sqlEscape(Dato.Cmp_Filtro) & p.a(-941382651)
                    End If
                End If

                If Dato.Cmp_Padre.Trim.ToUpper <> DATOTMP.Cmp_Padre.Trim.ToUpper Then 'CAMPO PADRE
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447371) & ModFunciones.sqlEscape(Dato.Cmp_Padre) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447399) & ModFunciones.sqlEscape(Dato.Cmp_Padre) & p.a(-941382651)
                    End If
                End If

                ' Char criteria such as CmpBase are closed with the same piece as text criteria.
                ' Numeric criteria such as Coord_X below get no closing piece.
                If Dato.CmpBase <> DATOTMP.CmpBase Then 'CAMPO BASE PARA OBTENER UN ELEMNTO DE CLAFILIACION SECUNDARIA
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447328) & Dato.CmpBase & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447306) & Dato.CmpBase & p.a(-941382651)
                    End If
                End If

                If Dato.Coord_X <> DATOTMP.Coord_X Then 'COORDENADA EN X DENTRO DE LA SECCION
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446327) & Dato.Coord_X
                    Else
                        SQL &= p.a(-941446312) & Dato.Coord_X
                    End If
                End If

                If Dato.Coord_Y <> DATOTMP.Coord_Y Then 'COORDENADA Y DENTRO DE LA SECCION
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446238) & Dato.Coord_Y
                    Else
                        SQL &= p.a(-941446223) & Dato.Coord_Y
                    End If
                End If

                ' Cve_Doc, Tipo_Sec, Unico, Nombre and DefValue are inherited properties. Their
                ' blank values come from the base class, plus the two assignments made in the
                ' parameterless constructor.
                If Dato.Cve_Doc <> DATOTMP.Cve_Doc Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941426473) & Dato.Cve_Doc
                    Else
                        SQL &= p.a(-941426394) & Dato.Cve_Doc
                    End If
                End If

                ' Dato_Gen defaults to an empty string, so any non-blank text becomes a criterion.
                If Dato.Dato_Gen.Trim.ToUpper <> DATOTMP.Dato_Gen.Trim.ToUpper Then 'NOMBRE DEL OBJETO
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447329) & ModFunciones.sqlEscape(Dato.Dato_Gen) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447252) & ModFunciones.sqlEscape(Dato.Dato_Gen) & p.a(-941382651)
                    End If
                End If

                ' Dato.DefValue is checked for Nothing first. DATOTMP.DefValue is an empty string
                ' from the constructor, so any non-blank default value, compared without regard to
                ' case, becomes a criterion.
                If Not Dato.DefValue Is Nothing AndAlso Dato.DefValue.ToString.Trim.ToUpper <> DATOTMP.DefValue.ToString.Trim.ToUpper Then 'VALOR POR DEFAULT DEL GRID

                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941442825) & ModFunciones.sqlEscape(Dato.DefValue.ToString) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941442876) & ModFunciones.sqlEscape(Dato.DefValue.ToString) & p.a(-941382651)
                    End If
                End If

                If Dato.Documentacion.Trim.ToUpper <> DATOTMP.Documentacion.Trim.ToUpper Then 'CAMPO DE DOCUMENTACION DE CAMPOS
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447244) & ModFunciones.sqlEscape(Dato.Documentacion) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447268) & ModFunciones.sqlEscape(Dato.Documentacion) & p.a(-941382651)
                    End If
                End If

                ' F_Obs is a Char flag, so only a character other than '0' adds a condition.
                If Not Dato.F_Obs = DATOTMP.F_Obs Then 'SE INSERTA SI ES ZONA DE OBSERVASIONES
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447169) & Dato.F_Obs & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447217) & Dato.F_Obs & p.a(-941382651)
                    End If

                End If

                If Not Dato.Field_is_Email = DATOTMP.Field_is_Email Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447214) & Dato.Field_is_Email
                    Else
                        SQL &= p.a(-941448134) & Dato.Field_is_Email

                    End If

                End If

                If Dato.FuncionAutomatica.Trim.ToUpper <> DATOTMP.FuncionAutomatica.Trim.ToUpper Then ' NOMBRE FUNCION AUTOMATICA MARCA O NOMBRE
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941448187) & ModFunciones.sqlEscape(Dato.FuncionAutomatica) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941448095) & ModFunciones.sqlEscape(Dato.FuncionAutomatica) & p.a(-941382651)
                    End If
                End If

                If Dato.FuncionEsp.Trim.ToUpper <> DATOTMP.FuncionEsp.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941448128) & ModFunciones.sqlEscape(Dato.FuncionEsp) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941448021) & ModFunciones.sqlEscape(Dato.FuncionEsp) & p.a(-941382651)
                    End If
                End If

                ' HourType adds a condition only when True, because the blank instance holds
                ' False. It is then sent as 1, so searching for rows where it is 0 is not
                ' possible.
                If Not Dato.HourType = DATOTMP.HourType Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941448015) & IIf(Dato.HourType, 1, 0)
                    Else
                        SQL &= p.a(-941448057) & IIf(Dato.HourType, 1, 0)
                    End If
                End If

                ' An Id_Dato01 of 0 means no id criterion, while any other value is added
                ' alongside the other conditions.
                If Not Dato.Id_Dato01 = DATOTMP.Id_Dato01 Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447960) & Dato.Id_Dato01
                    Else
                        SQL &= p.a(-941447939) & Dato.Id_Dato01
                    End If
                End If

                If Not Dato.Idx_Tab = DATOTMP.Idx_Tab Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446930) & Dato.Idx_Tab
                    Else
                        SQL &= p.a(-941446915) & Dato.Idx_Tab
                    End If
                End If

                ' The Llave criterion is skipped when Dato still holds the shared default, so a
                ' search can only ask for a value different from that default.
                If Dato.Llave.Trim.ToUpper <> DATOTMP.Llave.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447995) & ModFunciones.sqlEscape(Dato.Llave) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447979) & ModFunciones.sqlEscape(Dato.Llave) & p.a(-941382651)
                    End If
                End If

                ' Longitud 50 is the default and cannot be searched for; 49 or 51 would add a
                ' condition.
                If Not Dato.Longitud = DATOTMP.Longitud Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447880) & Dato.Longitud
                    Else
                        SQL &= p.a(-941447922) & Dato.Longitud
                    End If
                End If


                If Not Dato.Multiple = DATOTMP.Multiple Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447913) & Dato.Multiple & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447836) & Dato.Multiple & p.a(-941382651)
                    End If
                End If

                If Dato.Nom_Col.Trim.ToUpper <> DATOTMP.Nom_Col.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447860) & ModFunciones.sqlEscape(Dato.Nom_Col) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447854) & ModFunciones.sqlEscape(Dato.Nom_Col) & p.a(-941382651)
                    End If
                End If

                ' Nombre is compared trimmed and upper-cased like the other text criteria.
                If Dato.Nombre.Trim.ToUpper <> DATOTMP.Nombre.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941427071) & ModFunciones.sqlEscape(Dato.Nombre) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941415492) & ModFunciones.sqlEscape(Dato.Nombre) & p.a(-941382651)
                    End If
                End If

                If Not Dato.O_Dato = DATOTMP.O_Dato Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447749) & Dato.O_Dato & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447798) & Dato.O_Dato & p.a(-941382651)
                    End If
                End If

                If Dato.Oculto.Trim.ToUpper <> DATOTMP.Oculto.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447780) & ModFunciones.sqlEscape(Dato.Oculto) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447709) & ModFunciones.sqlEscape(Dato.Oculto) & p.a(-941382651)
                    End If
                End If

                If Not Dato.Page_Index = DATOTMP.Page_Index Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446864) & Dato.Page_Index
                    Else
                        SQL &= p.a(-941446908) & Dato.Page_Index
                    End If
                End If

                ' Plantilla and Tab_Bng are compared as integers, where 0 means no criterion.
                If Not Dato.Plantilla = DATOTMP.Plantilla Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447691) & Dato.Plantilla

                    Else
                        SQL &= p.a(-941447718) & Dato.Plantilla
                    End If
                End If

                If Not Dato.Rel_Def = DATOTMP.Rel_Def Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450718) & Dato.Rel_Def & p.a(-941382651)
                    Else
                        SQL &= p.a(-941450704) & Dato.Rel_Def & p.a(-941382651)
                    End If
                End If

                If Dato.SoloLectura.Trim.ToUpper <> DATOTMP.SoloLectura.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450727) & ModFunciones.sqlEscape(Dato.SoloLectura) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941450653) & ModFunciones.sqlEscape(Dato.SoloLectura) & p.a(-941382651)
                    End If
                End If

                If Not Dato.Tab_Bng = DATOTMP.Tab_Bng Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446813) & Dato.Tab_Bng

                    Else
                        SQL &= p.a(-941446798) & Dato.Tab_Bng
                    End If
                End If

                ' Tipo_Sec and Unico are inherited Char values, compared against the blank
                ' instance the same way as the local flags.
                If Not Dato.Tipo_Sec = DATOTMP.Tipo_Sec Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450680) & Dato.Tipo_Sec & p.a(-941382651)
                    Else
                        SQL &= p.a(-941448254) & Dato.Tipo_Sec & p.a(-941382651)
                    End If
                End If

                If Not Dato.Unico = DATOTMP.Unico Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450659) & Dato.Unico & p.a(-941382651)
                    Else
                        SQL &= p.a(-941450579) & Dato.Unico & p.a(-941382651)
                    End If
                End If

                If Dato.ValidacionEsp.Trim.ToUpper <> DATOTMP.ValidacionEsp.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450576) & ModFunciones.sqlEscape(Dato.ValidacionEsp) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941450600) & ModFunciones.sqlEscape(Dato.ValidacionEsp) & p.a(-941382651)
                    End If
                End If

                ' Width 112 is the default, so only another width adds a condition.
                If Not Dato.Width = DATOTMP.Width Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446662) & Dato.Width

                    Else
                        SQL &= p.a(-941450501) & Dato.Width & p.a(-941382651)
                    End If
                End If

                ' Multilinea, like HourType, can only be searched for as 1.
                If Not Dato.Multilinea = DATOTMP.Multilinea Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450546) & IIf(Dato.Multilinea, 1, 0)
                    Else
                        SQL &= p.a(-941450542) & IIf(Dato.Multilinea, 1, 0)
                    End If
                End If

                ' A prefix piece is placed before the criteria only when there are criteria. With
                ' none, the base query runs with nothing appended.
                If Not SQL.Trim = String.Empty Then
                    SQL = p.a(-941382207) & SQL
                End If
                ' The base query piece goes in front of the criteria string built above, and the
                ' whole search runs on CONFIG.SystemConnectionString.
                Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(p.a(-941450439) & SQL, CONFIG.SystemConnectionString)

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    ' arr starts with length 0, and ReDim Preserve grows it by one per row. For
                    ' example, after three rows arr.Length is 3 and indexes 0 to 2 are filled.
                    Dim arr(-1) As CLS_DOC_GRL01
                    For Each Row As DataRow In dt.Rows
                        ReDim Preserve arr(arr.Length)
                        ' Each row becomes a full object through the DataRow constructor, so a
                        ' conversion failure in any row aborts the whole search through the catch.
                        arr(arr.Length - 1) = New CLS_DOC_GRL01(Row)
                    Next
                    Return arr
                End If
            Else
                ' When Dato is Nothing, the message is only written to the console and the
                ' function returns Nothing.
                Console.WriteLine(p.a(-941450472))
            End If
        Catch ex As Exception
            Dim Msg = String.Format(p.a(-941450325), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Uses the same criteria builder as FindBy over a different base query. The results are light
    ''' objects with only Id_Dato01, Dato_Gen, Nombre, Tipo_Sec, Idx_Tab, F_Obs and Multiple filled;
    ''' every other property keeps its declared default. The criteria code is a separate copy, so a
    ''' change to a condition in FindBy has to be repeated here.
    ''' </summary>
    Public Shared Function SimpleHelp_FindBy(ByVal Dato As CLS_DOC_GRL01) As CLS_DOC_GRL01()
        Dim SQL As String = String.Empty
        Try

            If Not Dato Is Nothing Then
                Dim DATOTMP As New CLS_DOC_GRL01
                If Not Dato.C_Dato = DATOTMP.C_Dato Then 'ID DEL DOCUMENTO
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447502) & Dato.C_Dato
                    Else
                        SQL &= p.a(-941447550) & Dato.C_Dato
                    End If
                End If

                If Dato.Cmp_Binding.Trim.ToUpper <> DATOTMP.Cmp_Binding.Trim.ToUpper Then 'NOMBRE DEL OBJETO
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447531) & ModFunciones.sqlEscape(Dato.Cmp_Binding) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447425) & ModFunciones.sqlEscape(Dato.Cmp_Binding) & p.a(-941382651)
                    End If
                End If

                If Dato.Cmp_Filtro.Trim.ToUpper <> DATOTMP.Cmp_Filtro.Trim.ToUpper Then 'NOMBRE DEL OBJETO
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447484) & ModFunciones.sqlEscape(Dato.Cmp_Filtro) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447377) & ModFunciones.sqlEscape(Dato.Cmp_Filtro) & p.a(-941382651)
                    End If
                End If

                If Dato.Cmp_Padre.Trim.ToUpper <> DATOTMP.Cmp_Padre.Trim.ToUpper Then 'CAMPO PADRE
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447371) & ModFunciones.sqlEscape(Dato.Cmp_Padre) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447399) & ModFunciones.sqlEscape(Dato.Cmp_Padre) & p.a(-941382651)
                    End If
                End If

                If Dato.CmpBase <> DATOTMP.CmpBase Then 'CAMPO BASE PARA OBTENER UN ELEMNTO DE CLAFILIACION SECUNDARIA
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447328) & Dato.CmpBase & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447306) & Dato.CmpBase & p.a(-941382651)
                    End If
                End If

                If Dato.Coord_X <> DATOTMP.Coord_X Then 'COORDENADA EN X DENTRO DE LA SECCION
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446327) & Dato.Coord_X
                    Else
                        SQL &= p.a(-941446312) & Dato.Coord_X
                    End If
                End If

                If Dato.Coord_Y <> DATOTMP.Coord_Y Then 'COORDENADA Y DENTRO DE LA SECCION
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446238) & Dato.Coord_Y
                    Else
                        SQL &= p.a(-941446223) & Dato.Coord_Y
                    End If
                End If

                If Dato.Cve_Doc <> DATOTMP.Cve_Doc Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941426473) & Dato.Cve_Doc
                    Else
                        SQL &= p.a(-941426394) & Dato.Cve_Doc
                    End If
                End If

                If Dato.Dato_Gen.Trim.ToUpper <> DATOTMP.Dato_Gen.Trim.ToUpper Then 'NOMBRE DEL OBJETO
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447329) & ModFunciones.sqlEscape(Dato.Dato_Gen) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447252) & ModFunciones.sqlEscape(Dato.Dato_Gen) & p.a(-941382651)
                    End If
                End If


                ' Here DefValue is compared through CallByName, which reads one property of each
                ' DefValue and then a property of that result by name at run time. A missing
                ' member raises a MissingMemberException, which the catch below rewraps. The
                ' criterion value itself is still sent through DefValue.ToString.
                If Not Dato.DefValue Is Nothing AndAlso CallByName(CallByName(Dato.DefValue, p.a(-941450357), CallType.Get), p.a(-941450368), CallType.Get) <> CallByName(CallByName(DATOTMP.DefValue, p.a(-941450350), CallType.Get), p.a(-941450368), CallType.Get) Then 'VALOR POR DEFAULT DEL GRID

                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941442825) & ModFunciones.sqlEscape(Dato.DefValue.ToString) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941442876) & ModFunciones.sqlEscape(Dato.DefValue.ToString) & p.a(-941382651)
                    End If
                End If

                If Dato.Documentacion.Trim.ToUpper <> DATOTMP.Documentacion.Trim.ToUpper Then 'CAMPO DE DOCUMENTACION DE CAMPOS
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447244) & ModFunciones.sqlEscape(Dato.Documentacion) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447268) & ModFunciones.sqlEscape(Dato.Documentacion) & p.a(-941382651)
                    End If
                End If

                If Not Dato.F_Obs = DATOTMP.F_Obs Then 'SE INSERTA SI ES ZONA DE OBSERVASIONES
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447169) & Dato.F_Obs & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447217) & Dato.F_Obs & p.a(-941382651)
                    End If

                End If

                If Not Dato.Field_is_Email = DATOTMP.Field_is_Email Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447214) & Dato.Field_is_Email
                    Else
                        SQL &= p.a(-941448134) & Dato.Field_is_Email

                    End If

                End If

                If Dato.FuncionAutomatica.Trim.ToUpper <> DATOTMP.FuncionAutomatica.Trim.ToUpper Then ' NOMBRE FUNCION AUTOMATICA MARCA O NOMBRE
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941448187) & ModFunciones.sqlEscape(Dato.FuncionAutomatica) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941448095) & ModFunciones.sqlEscape(Dato.FuncionAutomatica) & p.a(-941382651)
                    End If
                End If

                If Dato.FuncionEsp.Trim.ToUpper <> DATOTMP.FuncionEsp.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941448128) & ModFunciones.sqlEscape(Dato.FuncionEsp) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941448021) & ModFunciones.sqlEscape(Dato.FuncionEsp) & p.a(-941382651)
                    End If
                End If

                If Not Dato.HourType = DATOTMP.HourType Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941448015) & IIf(Dato.HourType, 1, 0)
                    Else
                        SQL &= p.a(-941448057) & IIf(Dato.HourType, 1, 0)
                    End If
                End If

                If Not Dato.Id_Dato01 = DATOTMP.Id_Dato01 Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447960) & Dato.Id_Dato01
                    Else
                        SQL &= p.a(-941447939) & Dato.Id_Dato01
                    End If
                End If

                If Not Dato.Idx_Tab = DATOTMP.Idx_Tab Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446930) & Dato.Idx_Tab
                    Else
                        SQL &= p.a(-941446915) & Dato.Idx_Tab
                    End If
                End If

                If Dato.Llave.Trim.ToUpper <> DATOTMP.Llave.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447995) & ModFunciones.sqlEscape(Dato.Llave) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447979) & ModFunciones.sqlEscape(Dato.Llave) & p.a(-941382651)
                    End If
                End If

                If Not Dato.Longitud = DATOTMP.Longitud Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447880) & Dato.Longitud
                    Else
                        SQL &= p.a(-941447922) & Dato.Longitud
                    End If
                End If


                If Not Dato.Multiple = DATOTMP.Multiple Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447913) & Dato.Multiple & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447836) & Dato.Multiple & p.a(-941382651)
                    End If
                End If

                If Dato.Nom_Col.Trim.ToUpper <> DATOTMP.Nom_Col.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447860) & ModFunciones.sqlEscape(Dato.Nom_Col) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447854) & ModFunciones.sqlEscape(Dato.Nom_Col) & p.a(-941382651)
                    End If
                End If

                If Dato.Nombre.Trim.ToUpper <> DATOTMP.Nombre.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941427071) & ModFunciones.sqlEscape(Dato.Nombre) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941415492) & ModFunciones.sqlEscape(Dato.Nombre) & p.a(-941382651)
                    End If
                End If

                If Not Dato.O_Dato = DATOTMP.O_Dato Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447749) & Dato.O_Dato & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447798) & Dato.O_Dato & p.a(-941382651)
                    End If
                End If

                If Dato.Oculto.Trim.ToUpper <> DATOTMP.Oculto.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447780) & ModFunciones.sqlEscape(Dato.Oculto) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941447709) & ModFunciones.sqlEscape(Dato.Oculto) & p.a(-941382651)
                    End If
                End If

                If Not Dato.Page_Index = DATOTMP.Page_Index Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446864) & Dato.Page_Index
                    Else
                        SQL &= p.a(-941446908) & Dato.Page_Index
                    End If
                End If

                If Not Dato.Plantilla = DATOTMP.Plantilla Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941447691) & Dato.Plantilla

                    Else
                        SQL &= p.a(-941447718) & Dato.Plantilla
                    End If
                End If

                If Not Dato.Rel_Def = DATOTMP.Rel_Def Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450718) & Dato.Rel_Def & p.a(-941382651)
                    Else
                        SQL &= p.a(-941450704) & Dato.Rel_Def & p.a(-941382651)
                    End If
                End If

                If Dato.SoloLectura.Trim.ToUpper <> DATOTMP.SoloLectura.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450727) & ModFunciones.sqlEscape(Dato.SoloLectura) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941450653) & ModFunciones.sqlEscape(Dato.SoloLectura) & p.a(-941382651)
                    End If
                End If

                If Not Dato.Tab_Bng = DATOTMP.Tab_Bng Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446813) & Dato.Tab_Bng

                    Else
                        SQL &= p.a(-941446798) & Dato.Tab_Bng
                    End If
                End If

                If Not Dato.Tipo_Sec = DATOTMP.Tipo_Sec Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450680) & Dato.Tipo_Sec & p.a(-941382651)
                    Else
                        SQL &= p.a(-941448254) & Dato.Tipo_Sec & p.a(-941382651)
                    End If
                End If

                If Not Dato.Unico = DATOTMP.Unico Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450659) & Dato.Unico & p.a(-941382651)
                    Else
                        SQL &= p.a(-941450579) & Dato.Unico & p.a(-941382651)
                    End If
                End If

                If Dato.ValidacionEsp.Trim.ToUpper <> DATOTMP.ValidacionEsp.Trim.ToUpper Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450576) & ModFunciones.sqlEscape(Dato.ValidacionEsp) & p.a(-941382651)
                    Else
                        SQL &= p.a(-941450600) & ModFunciones.sqlEscape(Dato.ValidacionEsp) & p.a(-941382651)
                    End If
                End If

                If Not Dato.Width = DATOTMP.Width Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941446662) & Dato.Width

                    Else
                        SQL &= p.a(-941450501) & Dato.Width & p.a(-941382651)
                    End If
                End If

                If Not Dato.Multilinea = DATOTMP.Multilinea Then
                    If SQL.Trim = String.Empty Then
                        SQL &= p.a(-941450546) & IIf(Dato.Multilinea, 1, 0)
                    Else
                        SQL &= p.a(-941450542) & IIf(Dato.Multilinea, 1, 0)
                    End If
                End If

                If Not SQL.Trim = String.Empty Then
                    SQL = p.a(-941382207) & SQL
                End If
                ' Only the base query piece differs from FindBy, so both searches accept identical
                ' example objects.
                Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(p.a(-941450257) & SQL, CONFIG.SystemConnectionString)

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim arr(-1) As CLS_DOC_GRL01
                    For Each Row As DataRow In dt.Rows
                        ReDim Preserve arr(arr.Length)
                        ' The parameterless constructor is used here, so no query runs per row and
                        ' none of GetData's null guards apply.
                        arr(arr.Length - 1) = New CLS_DOC_GRL01()
                        With arr(arr.Length - 1)
                            ' CInt of a DBNull id throws InvalidCastException, which ends the
                            ' whole search through the catch. Idx_Tab is the only column here
                            ' guarded with IsDBNull.
                            .Id_Dato01 = CInt(Row(p.a(-941448779)))
                            .Dato_Gen = Row(p.a(-941448827)).ToString.Trim()
                            .Nombre = Row(p.a(-941384347)).ToString.Trim()
                            .Tipo_Sec = CChar(Row(p.a(-941444042)).ToString.Trim())
                            If Not IsDBNull(Row(p.a(-941444089))) Then .Idx_Tab = CShort(Row(p.a(-941444089)))
                            ' F_Obs and Multiple take the first character of the trimmed column
                            ' text, the same way CChar works in GetData.
                            .F_Obs = CChar(Row(p.a(-941448810)).ToString.Trim())
                            .Multiple = CChar(Row(p.a(-941447621)).ToString.Trim())
                        End With
                    Next
                    Return arr
                End If
            Else
                Console.WriteLine(p.a(-941450472))
            End If
        Catch ex As Exception
            ' Failures are logged and rethrown with this search's own message argument, so only
            ' the formatted text reaches the caller.
            Dim Msg = String.Format(p.a(-941451256), ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try
    End Function
End Class
End Namespace
