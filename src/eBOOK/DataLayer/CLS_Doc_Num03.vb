Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Namespace eBOOK.DataLayer
    ''' <summary>
    ''' One row of DOC_NUM, a numeric field of a document template, with its loading, insert,
    ''' update, delete and search statements.
    ''' </summary>
    Public Class CLS_Doc_Num03
        Inherits CLS_BaseTemplateField

#Region "Datos privados Template_Num"
        ''' <summary>
        ''' Identity key of the DOC_NUM row. Update and Delete put it in their WHERE clause, so it
        ''' must already hold the stored id before either is called. Only the DataRow loader sets it
        ''' from the database. Insert returns the new id but leaves this field as it was. Because a
        ''' fresh object holds 0, FindBy treats 0 as not given and adds no Id_Num clause for it.
        ''' </summary>
        Private m_Id_Num As Int32

        ''' <summary>
        ''' Text column Dato_Num. The loader stores it trimmed, and a NULL column becomes an empty
        ''' string. Every insert and update script writes it quoted through sqlEscape. It is one of
        ''' the columns the second UPDATE statement of each update script writes again.
        ''' </summary>
        Private m_Dato_Num As String = String.Empty
        ''' <summary>
        ''' Numeric column C_Num. When the stored column is NULL, the loader keeps the field's
        ''' current value, which is 0 on a fresh object. Both UPDATE statements of every update
        ''' script write it, with no quotes.
        ''' </summary>
        Private m_C_Num As Int32

        ''' <summary>
        ''' Defaults to "0"c, which LlenarClase keeps when the stored O_Num is blank. FindBy never
        ''' filters on "0".
        ''' </summary>
        Private m_O_Num As Char = "0"c

        ''' <summary>
        ''' Horizontal position column Coord_X, held as Int16. The loader assigns the stored value
        ''' by implicit conversion, so a stored number outside -32768 to 32767 throws, and the whole
        ''' load fails with the wrapped message. Only the first UPDATE statement of each update
        ''' script writes it.
        ''' </summary>
        Private m_Coord_X As Int16
        ''' <summary>
        ''' Vertical position column Coord_Y. It follows the same Int16 range and NULL rules as
        ''' Coord_X, and is written only by the first UPDATE statement.
        ''' </summary>
        Private m_Coord_Y As Int16

        ''' <summary>
        ''' Column Idx_Tab, held as Int16. A NULL column leaves 0 on a fresh object. It is one of
        ''' the few columns SimpleHelp_FindBy also copies into its light results.
        ''' </summary>
        Private m_Idx_Tab As Int16

        ''' <summary>
        ''' 112 is the default width. FindBy treats 112 as not given and never filters on it.
        ''' </summary>
        Private m_Width As Int16 = 112

        ''' <summary>
        ''' Column Nom_Col. The three- and four-argument update scripts find their rows by comparing
        ''' the FieldName argument with this column. Their first statement also rewrites Nom_Col
        ''' from this field, so the field and the argument should agree if the second statement is
        ''' to find the same rows.
        ''' </summary>
        Private m_Nom_Col As String = String.Empty
        ''' <summary>
        ''' Text column Valida. The loader stores it trimmed, and both UPDATE statements of every
        ''' update script rewrite it.
        ''' </summary>
        Private m_Valida As String = String.Empty
        ''' <summary>
        ''' Text column Cmp_Padre. It has the same trimming and double-write behaviour as Valida.
        ''' </summary>
        Private m_Cmp_Padre As String = String.Empty
        ''' <summary>
        ''' Text column Cmp_Filtro. It has the same trimming and double-write behaviour as Valida.
        ''' </summary>
        Private m_Cmp_Filtro As String = String.Empty
        ''' <summary>
        ''' Numeric column Plantilla. It is written bare by the insert and by the first UPDATE
        ''' statement only. It is separate from Cve_Doc, which the TemplateId overloads use to find
        ''' rows.
        ''' </summary>
        Private m_Plantilla As Int32
        ''' <summary>
        ''' Text column Cmp_Binding. The loader stores it trimmed, and both UPDATE statements
        ''' rewrite it.
        ''' </summary>
        Private m_Cmp_Binding As String = String.Empty
        ''' <summary>
        ''' Defaults to "N". Delete removes only rows whose Llave is "N", and FindBy cannot filter
        ''' on "N".
        ''' </summary>
        Private m_Llave As String = "N"
        ''' <summary>
        ''' Numeric column Tab_Bng. The insert and first update statements write it with a leading
        ''' unary plus, which leaves an Int32 value unchanged. The second statements write it
        ''' plainly.
        ''' </summary>
        Private m_Tab_Bng As Int32
        ''' <summary>
        ''' Column Oculto, default "N". The loader replaces it only when the stored text is not
        ''' blank. Only the first UPDATE statement writes it.
        ''' </summary>
        Private m_Oculto As String = "N"
        ''' <summary>
        ''' The insert writes this flag as 'S' or 'N'; none of the update scripts change it.
        ''' </summary>
        Private m_ActualizaChecka As Boolean = True ' Está actualizado en la base de datos Cheka
        ''' <summary>
        ''' Column Formula. The loader stores it trimmed, and both UPDATE statements rewrite it.
        ''' </summary>
        Private m_Formula As String = String.Empty
        ''' <summary>
        ''' Column Letra. The loader stores it trimmed. Of the update statements, only the first one
        ''' writes it.
        ''' </summary>
        Private m_Letra As String = String.Empty
        ''' <summary>
        ''' Column Ord_Calc. The loader keeps the current value when the column is NULL. Both UPDATE
        ''' statements rewrite it.
        ''' </summary>
        Private m_Ord_Calc As Int32 ' Orden de Cálculo
        ''' <summary>
        ''' Column Solo_Lect, default "N". A blank stored value keeps "N". Only the first UPDATE
        ''' statement writes it.
        ''' </summary>
        Private m_Solo_Lect As String = "N"
        ''' <summary>
        ''' Column Cmp_Base, held as a single Char with default "0"c. The scripts write it quoted
        ''' through sqlEscape. FindBy compares it as a Char, so no trimming or case folding applies.
        ''' </summary>
        Private m_Cmp_Base As Char = "0"c ' Verifica si es Campo Base o no (N = Normal S = Campo Base)
        ''' <summary>
        ''' Column Rel_Def, a single Char with default "0"c. It is written by both UPDATE
        ''' statements, and FindBy compares it exactly.
        ''' </summary>
        Private m_Rel_Def As Char = "0"c
        ''' <summary>
        ''' Column Documentacion. The loader stores it trimmed, and both UPDATE statements rewrite
        ''' it.
        ''' </summary>
        Private m_Documentacion As String = String.Empty
        ''' <summary>
        ''' Column Validacion_Esp. It has the same trimming and double-write behaviour as
        ''' Documentacion.
        ''' </summary>
        Private m_Validacion_Esp As String = String.Empty
        ''' <summary>
        ''' Column Funcion_Esp. It has the same trimming and double-write behaviour as
        ''' Documentacion.
        ''' </summary>
        Private m_Funcion_Esp As String = String.Empty
        ''' <summary>
        ''' Column Funcion_Automatica, default "N". The loader keeps "N" when the stored text is
        ''' blank, and both UPDATE statements rewrite it.
        ''' </summary>
        Private m_Funcion_Automatica As String = "N"

        ''' <summary>
        ''' Column Link_Vista. A NULL column keeps the current value, and both UPDATE statements
        ''' write it bare.
        ''' </summary>
        Private m_Link_Vista As Int32
        ''' <summary>
        ''' Column Link_Book. It follows the same rules as Link_Vista.
        ''' </summary>
        Private m_Link_Book As Int32
        ''' <summary>
        ''' Column Pag_Index. It is exposed as Page_Index, and only the first UPDATE statement
        ''' writes it.
        ''' </summary>
        Private m_Pag_Index As Int32
        ''' <summary>
        ''' Column Totalizable. Every script writes it as 1 for True and 0 for False, and only the
        ''' first UPDATE statement writes it.
        ''' </summary>
        Private m_ToTotalizable As Boolean = False
#End Region

#Region "Propiedades Template_Num"
        ''' <summary>
        ''' The setter is the only way, besides loading, to point Update and Delete at an existing
        ''' row. For example, the id returned by Insert can be assigned here.
        ''' </summary>
        Public Property Id_Num() As Int32
            Get
                Return Me.m_Id_Num
            End Get
            Set(ByVal value As Int32)
                Me.m_Id_Num = value
            End Set
        End Property

        ''' <summary>
        ''' Maps to column Dato_Num. The setter accepts Nothing, but FindBy then fails when it trims
        ''' the value.
        ''' </summary>
        Public Property Dato_Num() As String
            Get
                Return Me.m_Dato_Num
            End Get
            Set(ByVal value As String)
                Me.m_Dato_Num = value
            End Set
        End Property

        Public Property C_Num() As Int32
            Get
                Return Me.m_C_Num
            End Get
            Set(ByVal value As Int32)
                Me.m_C_Num = value
            End Set
        End Property

        ''' <summary>
        ''' A Char property, so only one character can be held. The loader keeps only the first
        ''' character of the stored text.
        ''' </summary>
        Public Property O_Num() As Char
            Get
                Return Me.m_O_Num
            End Get
            Set(ByVal value As Char)
                Me.m_O_Num = value
            End Set
        End Property

        Public Property Coord_X() As Int16
            Get
                Return Me.m_Coord_X
            End Get
            Set(ByVal value As Int16)
                Me.m_Coord_X = value
            End Set
        End Property

        Public Property Coord_Y() As Int16
            Get
                Return Me.m_Coord_Y
            End Get
            Set(ByVal value As Int16)
                Me.m_Coord_Y = value
            End Set
        End Property

        Public Property Idx_Tab() As Int16
            Get
                Return Me.m_Idx_Tab
            End Get
            Set(ByVal value As Int16)
                Me.m_Idx_Tab = value
            End Set
        End Property

        ''' <summary>
        ''' The setter has no range check. Any Int16 is accepted and written as is.
        ''' </summary>
        Public Property Width() As Int16
            Get
                Return Me.m_Width
            End Get
            Set(ByVal value As Int16)
                Me.m_Width = value
            End Set
        End Property

        Public Property Nom_Col() As String
            Get
                Return Me.m_Nom_Col
            End Get
            Set(ByVal value As String)
                Me.m_Nom_Col = value
            End Set
        End Property

        Public Property Valida() As String
            Get
                Return Me.m_Valida
            End Get
            Set(ByVal value As String)
                Me.m_Valida = value
            End Set
        End Property

        Public Property Cmp_Padre() As String
            Get
                Return Me.m_Cmp_Padre
            End Get
            Set(ByVal value As String)
                Me.m_Cmp_Padre = value
            End Set
        End Property

        Public Property Cmp_Filtro() As String
            Get
                Return Me.m_Cmp_Filtro
            End Get
            Set(ByVal value As String)
                Me.m_Cmp_Filtro = value
            End Set
        End Property

        Public Property Plantilla() As Int32
            Get
                Return Me.m_Plantilla
            End Get
            Set(ByVal value As Int32)
                Me.m_Plantilla = value
            End Set
        End Property

        Public Property Cmp_Binding() As String
            Get
                Return Me.m_Cmp_Binding
            End Get
            Set(ByVal value As String)
                Me.m_Cmp_Binding = value
            End Set
        End Property

        ''' <summary>
        ''' Delete checks the Llave stored in the database, not this property. A new value therefore
        ''' affects Delete only after Update has written it.
        ''' </summary>
        Public Property Llave() As String
            Get
                Return Me.m_Llave
            End Get
            Set(ByVal value As String)
                Me.m_Llave = value
            End Set
        End Property

        Public Property Tab_Bng() As Int32
            Get
                Return Me.m_Tab_Bng
            End Get
            Set(ByVal value As Int32)
                Me.m_Tab_Bng = value
            End Set
        End Property

        Public Property Oculto() As String
            Get
                Return Me.m_Oculto
            End Get
            Set(ByVal value As String)
                Me.m_Oculto = value
            End Set
        End Property

        ''' <summary>
        ''' Read from column ActualizaCheka. Of the scripts in this class, only the insert writes
        ''' it.
        ''' </summary>
        Public Property ActualizaChecka() As Boolean
            Get
                Return Me.m_ActualizaChecka
            End Get
            Set(ByVal value As Boolean)
                Me.m_ActualizaChecka = value
            End Set
        End Property

        Public Property Formula() As String
            Get
                Return Me.m_Formula
            End Get
            Set(ByVal value As String)
                m_Formula = value
            End Set
        End Property

        Public Property Letra() As String
            Get
                Return Me.m_Letra
            End Get
            Set(ByVal value As String)
                m_Letra = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes m_Ord_Calc under a different name. The scripts and FindBy use the column name
        ''' Ord_Calc.
        ''' </summary>
        Public Property OrdenCalculo() As Int32
            Get
                Return Me.m_Ord_Calc
            End Get
            Set(ByVal value As Int32)
                m_Ord_Calc = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes m_Solo_Lect. The column it maps to is Solo_Lect.
        ''' </summary>
        Public Property SoloLectura() As String
            Get
                Return Me.m_Solo_Lect
            End Get
            Set(ByVal value As String)
                m_Solo_Lect = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes m_Cmp_Base as a Char. The column it maps to is Cmp_Base.
        ''' </summary>
        Public Property CmpBase() As Char
            Get
                Return Me.m_Cmp_Base
            End Get
            Set(ByVal value As Char)
                m_Cmp_Base = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes m_Rel_Def as a Char. The column it maps to is Rel_Def.
        ''' </summary>
        Public Property Rel_Def() As Char
            Get
                Return Me.m_Rel_Def
            End Get
            Set(ByVal value As Char)
                m_Rel_Def = value
            End Set
        End Property

        Public Property Documentacion() As String
            Get
                Return Me.m_Documentacion
            End Get
            Set(ByVal value As String)
                m_Documentacion = value
            End Set
        End Property

        Public Property ValidacionEsp() As String
            Get
                Return Me.m_Validacion_Esp
            End Get
            Set(ByVal value As String)
                m_Validacion_Esp = value
            End Set
        End Property

        Public Property FuncionEsp() As String
            Get
                Return Me.m_Funcion_Esp
            End Get
            Set(ByVal value As String)
                m_Funcion_Esp = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes m_Funcion_Automatica. The column it maps to is Funcion_Automatica.
        ''' </summary>
        Public Property FuncionAutomatica() As String
            Get
                Return Me.m_Funcion_Automatica
            End Get
            Set(ByVal value As String)
                m_Funcion_Automatica = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes m_Link_Book. The column it maps to is Link_Book.
        ''' </summary>
        Public Property LinkBook() As Int32
            Get
                Return Me.m_Link_Book
            End Get
            Set(ByVal value As Int32)
                m_Link_Book = value
            End Set
        End Property

        Public Property LinkVista() As Int32
            Get
                Return Me.m_Link_Vista
            End Get
            Set(ByVal value As Int32)
                m_Link_Vista = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes m_Pag_Index. The column it maps to is Pag_Index.
        ''' </summary>
        Public Property Page_Index() As Int32
            Get
                Return Me.m_Pag_Index
            End Get
            Set(ByVal value As Int32)
                m_Pag_Index = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes m_ToTotalizable. The scripts store it as 1 or 0 in column Totalizable.
        ''' </summary>
        Public Property Totalizable() As Boolean
            Get
                Return Me.m_ToTotalizable
            End Get
            Set(ByVal value As Boolean)
                m_ToTotalizable = value
            End Set
        End Property

#End Region

#Region "Métodos Plantilla"

        ''' <summary>
        ''' Every constructor sets m_DefValue to String.Empty. FindBy calls ToString on a fresh
        ''' instance's DefValue, which would fail if it were Nothing.
        ''' </summary>
        Public Sub New()
            'Inicializar todos los objetos con valor predeterminado
            m_DefValue = String.Empty
        End Sub

        ''' <summary>
        ''' Loads the row with this Id_Num through the system connection string. An unknown id
        ''' leaves a default object.
        ''' </summary>
        Public Sub New(ByVal Id_Num03 As Int32)
            ' Set before loading, so DefValue is String.Empty even when no row has this id and the
            ' loader returns without touching the object.
            m_DefValue = String.Empty
            ' Any failure in the load propagates out of the constructor as the wrapped Exception,
            ' so the caller gets no object.
            Call LlenarClase(Id_Num03)
        End Sub

        ''' <summary>
        ''' Row must carry every DOC_NUM column that LlenarClase reads.
        ''' </summary>
        Public Sub New(ByVal Row As DataRow)
            ' Set first, so DefValue is String.Empty until the loader overwrites it from the
            ' DefaultValue column.
            m_DefValue = String.Empty
            ' A Nothing row makes the loader throw its "No existe el registro" message, wrapped
            ' once with the loader's prefix.
            Call LlenarClase(Row)
        End Sub
        ''' <summary>
        ''' Builds the VALUES part of the insert. The value order is fixed and must match the target
        ''' column order one to one. Text is passed through sqlEscape and quoted, numbers are
        ''' written bare, Totalizable becomes 1 or 0, and ActualizaChecka becomes 'S' or 'N'. Being
        ''' Overridable, a derived class can replace it, and Insert calls it through the override.
        ''' </summary>
        Protected Friend Overridable Function GetInsertScript() As String
            ' The Catch turns any failure while building the text into the generic insert-script
            ' message.
            Try
                ' Worked start of the text: Cve_Doc 12, Dato_Num "Total", C_Num 3 and O_Num "0"c
                ' give " values(12,'Total',3,'0',". IIf returns an Object, and joining it with &
                ' turns 1 or 0 into the text "1" or "0". Values that are not declared in this
                ' class, such as m_Cve_Doc, m_Tipo_Sec, m_Nombre, m_DefValue and m_DisplayFormat,
                ' are placed at fixed positions among this class's own fields.
                Return " values(" & _
                            m_Cve_Doc & "," & _
                            "'" & sqlEscape(m_Dato_Num) & "'," & _
                            m_C_Num & "," & _
                            "'" & sqlEscape(m_O_Num) & "'," & _
                            m_Coord_X & "," & _
                            m_Coord_Y & "," & _
                            "'" & sqlEscape(m_Tipo_Sec) & "'," & _
                            m_Idx_Tab & "," & _
                            m_Width & "," & _
                            "'" & sqlEscape(m_Nom_Col) & "','" & _
                            sqlEscape(m_Valida) & "','" & _
                             sqlEscape(m_Cmp_Padre) & "','" & _
                             sqlEscape(m_Cmp_Filtro) & "'," & _
                             m_Plantilla & ",'" & _
                             sqlEscape(m_Cmp_Binding) & "','" & _
                             sqlEscape(m_Llave) & "'," & _
                             +m_Tab_Bng & ",'" & _
                             sqlEscape(m_Oculto) & "','" & _
                             sqlEscape(m_Formula) & "','" & _
                             sqlEscape(m_Letra) & "'," & _
                             m_Ord_Calc & ",'" & _
                             sqlEscape(m_Solo_Lect) & "','" & _
                             sqlEscape(m_Cmp_Base) & "','" & _
                             sqlEscape(m_Rel_Def) & "','" & _
                             sqlEscape(m_Nombre) & "','" & _
                             sqlEscape(m_Documentacion) & "','" & _
                             sqlEscape(m_Validacion_Esp) & "','" & _
                             sqlEscape(m_Funcion_Esp) & "','" & _
                             sqlEscape(m_Funcion_Automatica) & "'," & _
                             m_Link_Book & "," & _
                             m_Link_Vista & ",'" & _
                             sqlEscape(m_DefValue) & "'," & _
                             m_Pag_Index & "," & _
                             IIf(m_ToTotalizable, 1, 0) & _
                             "," & EnvironmentVariable & ",'" & _
                             sqlEscape(m_DisplayFormat) & "','" & _
                             IIf(ActualizaChecka, "S", "N") & "','" & _
                             sqlEscape(FunctionInParameters) & "','" & _
                             sqlEscape(FunctionOutParameters) & "')"
            Catch ex As Exception
                ' Every Catch in this class writes to the console and throws a new plain Exception
                ' holding only text. The original exception type and stack trace are not attached,
                ' so callers can tell failures apart only by message.
                Dim Msg As String = String.Format("Error al obtener script de inserción de DOC_NUM {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Runs the overload below with the system connection string from Config.
        ''' </summary>
        Public Function Insert() As Int32
            Return Insert(Config.SystemConnectionString)
        End Function

        ''' <summary>
        ''' The insert and SELECT SCOPE_IDENTITY() run in one batch, so the identity read is the one
        ''' this insert produced in this scope; CInt turns the numeric result into Int32. The new id
        ''' is returned but not stored in Id_Num. Assign it before calling Update or Delete on the
        ''' same instance, or they will target Id_Num 0.
        ''' </summary>
        Public Function Insert(ByVal ConnString As String) As Int32
            ' A failure inside GetInsertScript is already wrapped there, and is wrapped again by
            ' this Catch, so the message then carries both prefixes.
            Try

                ' InsertInto is not declared in this class. Its text is placed directly before "
                ' values(", so together they must form a complete INSERT statement. The INSERT
                ' returns no result set, so the first value ExecuteScalar sees is the
                ' SCOPE_IDENTITY() result.
                Dim Res As Int32 = CInt(SqlHelper.ExecuteScalar(String.Format("{0}{1} {2}", InsertInto, GetInsertScript, "SELECT SCOPE_IDENTITY()"), ConnString))
                ' The identity is returned to the caller only. Id_Num on this instance keeps its
                ' previous value.
                Return Res
            Catch ex As Exception
                Dim Msg As String = String.Format("Error al insertar el Campo Numérico  {0} ", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try

        End Function

        ''' <summary>
        ''' Update keyed by Id_Num, so Id_Num must already hold the row's id; it is 0 on a new
        ''' instance unless set. Every column is rewritten from the current field values, not only
        ''' the changed ones. ActualizaCheka is not in the SET list, so the stored flag keeps its
        ''' value.
        ''' </summary>
        Public Function GetUpdateScript() As String

            ' The Catch wraps any failure in building the text with the update-script prefix.
            Try

                ' Returns two UPDATE statements joined by ";". The first rewrites every mapped
                ' column of the row with this Id_Num. The second rewrites a subset, from Dato_Num
                ' to Link_Vista plus the function parameters, on rows that also match this
                ' object's Nombre and Tipo_Sec. The first statement has just stored those two
                ' values on the row, so the second normally finds the same row and writes the same
                ' values again. For example, an existing Id_Num 57 is matched once by each
                ' statement, and an unknown id is matched by neither.
                Return "Update DOC_NUM Set " & _
                     "Cve_Doc=" & m_Cve_Doc & "," & _
                     "Dato_Num='" & sqlEscape(m_Dato_Num) & "'," & _
                     "C_Num=" & m_C_Num & "," & _
                     "O_Num='" & sqlEscape(m_O_Num) & "'," & _
                     "Coord_X=" & m_Coord_X & "," & _
                     "Coord_Y=" & m_Coord_Y & "," & _
                     "Tipo_Sec='" & sqlEscape(m_Tipo_Sec) & "'," & _
                     "Idx_Tab=" & m_Idx_Tab & "," & _
                     "Width=" & m_Width & "," & _
                     "Nom_Col='" & sqlEscape(m_Nom_Col) & "'," & _
                     "Valida='" & sqlEscape(m_Valida) & "'," & _
                     "Cmp_Padre='" & sqlEscape(m_Cmp_Padre) & "'," & _
                     "Cmp_Filtro='" & sqlEscape(m_Cmp_Filtro) & "'," & _
                     "Plantilla=" & m_Plantilla & "," & _
                     "Cmp_Binding='" & sqlEscape(m_Cmp_Binding) & "'," & _
                     "Llave='" & sqlEscape(m_Llave) & "'," & _
                     "Tab_Bng=" & +m_Tab_Bng & "," & _
                     "Oculto='" & sqlEscape(m_Oculto) & "'," & _
                     "Formula='" & sqlEscape(m_Formula) & "'," & _
                     "Letra='" & sqlEscape(m_Letra) & "'," & _
                     "Ord_Calc=" & m_Ord_Calc & "," & _
                     "Solo_Lect='" & sqlEscape(m_Solo_Lect) & "'," & _
                     "Cmp_Base='" & sqlEscape(m_Cmp_Base) & "'," & _
                     "Rel_Def='" & sqlEscape(m_Rel_Def) & "'," & _
                     "Nombre='" & sqlEscape(m_Nombre) & "'," & _
                     "Documentacion='" & sqlEscape(m_Documentacion) & "'," & _
                     "Validacion_Esp='" & sqlEscape(m_Validacion_Esp) & "'," & _
                     "Funcion_Esp='" & sqlEscape(m_Funcion_Esp) & "'," & _
                     "Funcion_Automatica='" & sqlEscape(m_Funcion_Automatica) & "'," & _
                     "Link_Book=" & m_Link_Book & "," & _
                     "Link_Vista=" & m_Link_Vista & "," & _
                     "DefaultValue='" & sqlEscape(m_DefValue) & "'," & _
                     "Pag_Index=" & m_Pag_Index & "," & _
                     "Totalizable=" & IIf(m_ToTotalizable, 1, 0) & _
                     ",EntornoVariable=" & m_EnvironmentVariable & _
                     ",DisplayFormat='" & sqlEscape(m_DisplayFormat) & _
                     "',FunctionInParameters='" & sqlEscape(FunctionInParameters) & _
                     "',FunctionOutParameters='" & sqlEscape(FunctionOutParameters) & _
                     "' Where Id_Num=" & m_Id_Num & _
                     "; Update DOC_NUM Set " & _
                     "Dato_Num='" & sqlEscape(m_Dato_Num) & _
                     "',C_Num=" & m_C_Num & _
                     ",Valida='" & sqlEscape(m_Valida) & _
                     "',Cmp_Padre='" & sqlEscape(m_Cmp_Padre) & _
                     "',Cmp_Filtro='" & sqlEscape(m_Cmp_Filtro) & _
                     "',Cmp_Binding='" & sqlEscape(m_Cmp_Binding) & _
                     "',Llave='" & sqlEscape(m_Llave) & _
                     "',Tab_Bng=" & m_Tab_Bng & _
                     ",Formula='" & sqlEscape(m_Formula) & _
                     "',Ord_Calc=" & m_Ord_Calc & _
                     ",Rel_Def='" & sqlEscape(m_Rel_Def) & _
                     "',Documentacion='" & sqlEscape(m_Documentacion) & _
                     "',Validacion_Esp='" & sqlEscape(m_Validacion_Esp) & _
                     "',Funcion_Esp='" & sqlEscape(m_Funcion_Esp) & _
                     "',Funcion_Automatica='" & sqlEscape(m_Funcion_Automatica) & _
                     "',Link_Book=" & m_Link_Book & _
                     ",Link_Vista=" & m_Link_Vista & _
                     ",FunctionInParameters='" & sqlEscape(FunctionInParameters) & _
                     "',FunctionOutParameters='" & sqlEscape(FunctionOutParameters) & _
                     "' Where Nombre='" & sqlEscape(m_Nombre) & _
                     "' AND Tipo_Sec='" & sqlEscape(m_Tipo_Sec) & _
                     "' AND Id_Num=" & m_Id_Num & _
                     "" & ""


            Catch ex As Exception
                ' Message text for any failure while building the Id_Num update text.
                Dim Msg As String = String.Format("Error al obtener script de actualización de DOC_NUM {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function
        ''' <summary>
        ''' Same SET list as the Id_Num version, but the row is found by template id, section type
        ''' and column name, so every row sharing those three values is updated. SectionType and
        ''' FieldName must be non-empty. The check throws inside the Try, so the caller receives
        ''' that message with the generic prefix added in front of it.
        ''' </summary>
        Public Function GetUpdateScript(TemplateId As Integer, SectionType As String, FieldName As String) As String
            ' The second UPDATE statement in this batch requires Tipo_Sec to equal both this
            ' object's Tipo_Sec and SectionType, and requires Cve_Doc and Nom_Col to equal
            ' TemplateId and FieldName. The first statement runs before it. Example: TemplateId 5,
            ' SectionType "D", FieldName "IMPORTE", with m_Tipo_Sec "E". The first statement
            ' changes the matched rows to Tipo_Sec 'E', and the second then matches nothing, since
            ' no row can have Tipo_Sec 'E' and 'D' at once.
            Try
                ' IsNullOrEmpty does not trim, so a SectionType or FieldName made only of spaces
                ' passes the check and is used as the row key.
                If String.IsNullOrEmpty(SectionType) = False AndAlso String.IsNullOrEmpty(FieldName) = False Then
                    ' The first statement writes every mapped column from this object, including
                    ' Cve_Doc, Tipo_Sec and Nom_Col. When those fields differ from TemplateId,
                    ' SectionType or FieldName, the matched rows take the field values and no
                    ' longer match the arguments afterwards. Unlike the Id_Num version, the second
                    ' statement here also writes DisplayFormat.
                    Return "Update DOC_NUM Set " &
                         "Cve_Doc=" & m_Cve_Doc & "," &
                         "Dato_Num='" & sqlEscape(m_Dato_Num) & "'," &
                         "C_Num=" & m_C_Num & "," &
                         "O_Num='" & sqlEscape(m_O_Num) & "'," &
                         "Coord_X=" & m_Coord_X & "," &
                         "Coord_Y=" & m_Coord_Y & "," &
                         "Tipo_Sec='" & sqlEscape(m_Tipo_Sec) & "'," &
                         "Idx_Tab=" & m_Idx_Tab & "," &
                         "Width=" & m_Width & "," &
                         "Nom_Col='" & sqlEscape(m_Nom_Col) & "'," &
                         "Valida='" & sqlEscape(m_Valida) & "'," &
                         "Cmp_Padre='" & sqlEscape(m_Cmp_Padre) & "'," &
                         "Cmp_Filtro='" & sqlEscape(m_Cmp_Filtro) & "'," &
                         "Plantilla=" & m_Plantilla & "," &
                         "Cmp_Binding='" & sqlEscape(m_Cmp_Binding) & "'," &
                         "Llave='" & sqlEscape(m_Llave) & "'," &
                         "Tab_Bng=" & +m_Tab_Bng & "," &
                         "Oculto='" & sqlEscape(m_Oculto) & "'," &
                         "Formula='" & sqlEscape(m_Formula) & "'," &
                         "Letra='" & sqlEscape(m_Letra) & "'," &
                         "Ord_Calc=" & m_Ord_Calc & "," &
                         "Solo_Lect='" & sqlEscape(m_Solo_Lect) & "'," &
                         "Cmp_Base='" & sqlEscape(m_Cmp_Base) & "'," &
                         "Rel_Def='" & sqlEscape(m_Rel_Def) & "'," &
                         "Nombre='" & sqlEscape(m_Nombre) & "'," &
                         "Documentacion='" & sqlEscape(m_Documentacion) & "'," &
                         "Validacion_Esp='" & sqlEscape(m_Validacion_Esp) & "'," &
                         "Funcion_Esp='" & sqlEscape(m_Funcion_Esp) & "'," &
                         "Funcion_Automatica='" & sqlEscape(m_Funcion_Automatica) & "'," &
                         "Link_Book=" & m_Link_Book & "," &
                         "Link_Vista=" & m_Link_Vista & "," &
                         "DefaultValue='" & sqlEscape(m_DefValue) & "'," &
                         "Pag_Index=" & m_Pag_Index & "," &
                         "Totalizable=" & IIf(m_ToTotalizable, 1, 0) &
                         ",EntornoVariable=" & m_EnvironmentVariable &
                         ",DisplayFormat='" & sqlEscape(m_DisplayFormat) &
                         "',FunctionInParameters='" & sqlEscape(FunctionInParameters) &
                         "',FunctionOutParameters='" & sqlEscape(FunctionOutParameters) &
                         "' Where Cve_Doc=" & TemplateId &
                         " AND Tipo_Sec='" & sqlEscape(SectionType) &
                         "' AND Nom_Col='" & sqlEscape(FieldName) &
                         "'" & "; Update DOC_NUM Set " &
                         "Dato_Num='" & sqlEscape(m_Dato_Num) &
                         "',C_Num=" & m_C_Num &
                         ",Valida='" & sqlEscape(m_Valida) &
                         "',Cmp_Padre='" & sqlEscape(m_Cmp_Padre) &
                         "',Cmp_Filtro='" & sqlEscape(m_Cmp_Filtro) &
                         "',Cmp_Binding='" & sqlEscape(m_Cmp_Binding) &
                         "',Llave='" & sqlEscape(m_Llave) &
                         "',Tab_Bng=" & m_Tab_Bng &
                         ",Formula='" & sqlEscape(m_Formula) &
                         "',Ord_Calc=" & m_Ord_Calc &
                         ",Rel_Def='" & sqlEscape(m_Rel_Def) &
                         "',Documentacion='" & sqlEscape(m_Documentacion) &
                         "',Validacion_Esp='" & sqlEscape(m_Validacion_Esp) &
                         "',Funcion_Esp='" & sqlEscape(m_Funcion_Esp) &
                         "',Funcion_Automatica='" & sqlEscape(m_Funcion_Automatica) &
                         "',Link_Book=" & m_Link_Book &
                         ",Link_Vista=" & m_Link_Vista &
                         ",DisplayFormat='" & sqlEscape(m_DisplayFormat) &
                         "',FunctionInParameters='" & sqlEscape(FunctionInParameters) &
                         "',FunctionOutParameters='" & sqlEscape(FunctionOutParameters) &
                         "' Where Nombre='" & sqlEscape(m_Nombre) &
                         "' AND Tipo_Sec='" & sqlEscape(m_Tipo_Sec) &
                         "' AND Cve_Doc=" & TemplateId &
                         " AND Tipo_Sec='" & sqlEscape(SectionType) &
                         "' AND Nom_Col='" & sqlEscape(FieldName) &
                         "'"

                Else
                    ' Thrown inside the Try, so the Catch just below receives it and rethrows it
                    ' with the generic update-script prefix.
                    Throw New Exception("Error al obtener el script de actualización de DOC_NUM. El tipo o campo de la sección no fueron proporcionados.")
                End If
            Catch ex As Exception
                ' The message carries both the generic prefix and the inner text, for example the
                ' missing-argument message thrown above.
                Dim Msg As String = String.Format("Error al obtener script de actualización de DOC_NUM {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Same as the three-argument overload, plus the condition ActualizaCheka='N', so rows
        ''' already marked 'S' are left unchanged.
        ''' </summary>
        Public Function GetUpdateScript(TemplateId As Integer, SectionType As String, FieldName As String, byCheckaModule As Boolean) As String
            ' The Catch wraps both the argument check and any failure in building the text.
            Try
                ' Same non-empty rule as the three-argument overload, including that
                ' whitespace-only text passes.
                If String.IsNullOrEmpty(SectionType) = False AndAlso String.IsNullOrEmpty(FieldName) = False Then
                    ' Both statements add ActualizaCheka='N'. A row stored with 'S', another
                    ' letter or NULL fails that comparison and is left as it is. Neither statement
                    ' sets ActualizaCheka, so a row that passes the check in the first statement
                    ' still passes it in the second.
                    Return "Update DOC_NUM Set " &
                         "Cve_Doc=" & m_Cve_Doc & "," &
                         "Dato_Num='" & sqlEscape(m_Dato_Num) & "'," &
                         "C_Num=" & m_C_Num & "," &
                         "O_Num='" & sqlEscape(m_O_Num) & "'," &
                         "Coord_X=" & m_Coord_X & "," &
                         "Coord_Y=" & m_Coord_Y & "," &
                         "Tipo_Sec='" & sqlEscape(m_Tipo_Sec) & "'," &
                         "Idx_Tab=" & m_Idx_Tab & "," &
                         "Width=" & m_Width & "," &
                         "Nom_Col='" & sqlEscape(m_Nom_Col) & "'," &
                         "Valida='" & sqlEscape(m_Valida) & "'," &
                         "Cmp_Padre='" & sqlEscape(m_Cmp_Padre) & "'," &
                         "Cmp_Filtro='" & sqlEscape(m_Cmp_Filtro) & "'," &
                         "Plantilla=" & m_Plantilla & "," &
                         "Cmp_Binding='" & sqlEscape(m_Cmp_Binding) & "'," &
                         "Llave='" & sqlEscape(m_Llave) & "'," &
                         "Tab_Bng=" & +m_Tab_Bng & "," &
                         "Oculto='" & sqlEscape(m_Oculto) & "'," &
                         "Formula='" & sqlEscape(m_Formula) & "'," &
                         "Letra='" & sqlEscape(m_Letra) & "'," &
                         "Ord_Calc=" & m_Ord_Calc & "," &
                         "Solo_Lect='" & sqlEscape(m_Solo_Lect) & "'," &
                         "Cmp_Base='" & sqlEscape(m_Cmp_Base) & "'," &
                         "Rel_Def='" & sqlEscape(m_Rel_Def) & "'," &
                         "Nombre='" & sqlEscape(m_Nombre) & "'," &
                         "Documentacion='" & sqlEscape(m_Documentacion) & "'," &
                         "Validacion_Esp='" & sqlEscape(m_Validacion_Esp) & "'," &
                         "Funcion_Esp='" & sqlEscape(m_Funcion_Esp) & "'," &
                         "Funcion_Automatica='" & sqlEscape(m_Funcion_Automatica) & "'," &
                         "Link_Book=" & m_Link_Book & "," &
                         "Link_Vista=" & m_Link_Vista & "," &
                         "DefaultValue='" & sqlEscape(m_DefValue) & "'," &
                         "Pag_Index=" & m_Pag_Index & "," &
                         "Totalizable=" & IIf(m_ToTotalizable, 1, 0) &
                         ",EntornoVariable=" & m_EnvironmentVariable &
                         ",DisplayFormat='" & sqlEscape(m_DisplayFormat) &
                         "',FunctionInParameters='" & sqlEscape(FunctionInParameters) &
                         "',FunctionOutParameters='" & sqlEscape(FunctionOutParameters) &
                         "' Where Cve_Doc=" & TemplateId &
                         " AND Tipo_Sec='" & sqlEscape(SectionType) &
                         "' AND Nom_Col='" & sqlEscape(FieldName) &
                         "'" & " AND ActualizaCheka='N'" &
                         "; Update DOC_NUM Set " &
                         "Dato_Num='" & sqlEscape(m_Dato_Num) &
                         "',C_Num=" & m_C_Num &
                         ",Valida='" & sqlEscape(m_Valida) &
                         "',Cmp_Padre='" & sqlEscape(m_Cmp_Padre) &
                         "',Cmp_Filtro='" & sqlEscape(m_Cmp_Filtro) &
                         "',Cmp_Binding='" & sqlEscape(m_Cmp_Binding) &
                         "',Llave='" & sqlEscape(m_Llave) &
                         "',Tab_Bng=" & m_Tab_Bng &
                         ",Formula='" & sqlEscape(m_Formula) &
                         "',Ord_Calc=" & m_Ord_Calc &
                         ",Rel_Def='" & sqlEscape(m_Rel_Def) &
                         "',Documentacion='" & sqlEscape(m_Documentacion) &
                         "',Validacion_Esp='" & sqlEscape(m_Validacion_Esp) &
                         "',Funcion_Esp='" & sqlEscape(m_Funcion_Esp) &
                         "',Funcion_Automatica='" & sqlEscape(m_Funcion_Automatica) &
                         "',Link_Book=" & m_Link_Book &
                         ",Link_Vista=" & m_Link_Vista &
                         ",DisplayFormat='" & sqlEscape(m_DisplayFormat) &
                         "',FunctionInParameters='" & sqlEscape(FunctionInParameters) &
                         "',FunctionOutParameters='" & sqlEscape(FunctionOutParameters) &
                         "' Where Nombre='" & sqlEscape(m_Nombre) &
                         "' AND Tipo_Sec='" & sqlEscape(m_Tipo_Sec) &
                         "' AND Cve_Doc=" & TemplateId &
                         " AND Tipo_Sec='" & sqlEscape(SectionType) &
                         "' AND Nom_Col='" & sqlEscape(FieldName) &
                         "'" & " AND ActualizaCheka='N'" &
                         "" & ""

                Else
                    ' Caught below and rethrown with the generic prefix in front.
                    Throw New Exception("Error al obtener el script de actualización de DOC_NUM. El tipo o campo de la sección no fueron proporcionados.")
                End If
            Catch ex As Exception
                ' Same wrapping as the three-argument overload.
                Dim Msg As String = String.Format("Error al obtener script de actualización de DOC_NUM {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Runs the overload below with the system connection string from Config.
        ''' </summary>
        Public Function Update() As Int32
            Return Update(Config.SystemConnectionString)
        End Function

        ''' <summary>
        ''' Runs the Id_Num version of the update script only, so Id_Num must already identify the
        ''' row.
        ''' </summary>
        Public Function Update(ByVal ConnString As String) As Int32
            Try
                ' @@ROWCOUNT is read after the whole batch and so counts only the last statement,
                ' the second UPDATE. That statement matches by Nombre and Tipo_Sec, which the
                ' first has just written, so an existing Id_Num normally returns 1 and an unknown
                ' one returns 0.
                Dim Val As Int32 = CInt(SqlHelper.ExecuteScalar(GetUpdateScript & " SELECT @@ROWCOUNT", ConnString))
                Return Val

            Catch ex As Exception
                ' A failure inside GetUpdateScript reaches this Catch already wrapped once, so its
                ' message then carries two prefixes.
                Dim Msg As String = String.Format("Error al actualizar Campo Numérico {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Deletes only when Llave is 'N'. Key fields are kept, and for them the result is 0, the
        ''' same as for an unknown Id_Num. This always uses the system connection string, while
        ''' Insert and Update also accept one.
        ''' </summary>
        Public Function Delete() As Integer
            ' Uses the system connection string from Config only.
            Try
                ' Id_Num is an Int32 formatted into the text, so the statement carries only digits
                ' and a possible minus sign. SELECT @@ROWCOUNT follows the DELETE in the same
                ' batch, and ExecuteScalar returns that count as the result.
                Return CInt(SqlHelper.ExecuteScalar(String.Format("DELETE FROM DOC_NUM WHERE Id_Num={0} AND Llave='N' SELECT @@ROWCOUNT", m_Id_Num), Config.SystemConnectionString))
            Catch ex As Exception
                ' Message text for any failure of the delete batch.
                Dim MSG As String = String.Format("Error al eliminarla Etiqueta. El error es: {0}", ex.Message)
                Console.WriteLine(MSG)
                Throw New Exception(MSG)
            End Try

        End Function
        ''' <summary>
        ''' Loads by id. If no row comes back, the object keeps its defaults and no error is raised,
        ''' whereas the DataRow overload throws for Nothing.
        ''' </summary>
        Private Sub LlenarClase(ByVal Id_Num03 As Int32)
            ' Stays Nothing if the query throws, and the Catch then wraps the error.
            Dim Dt As DataTable
            Try
                ' SELECT * returns every column, so the DataRow loader finds each name it indexes.
                ' The id is an Int32 concatenated into the text.
                Dt = SqlHelper.ExecuteDataTable("SELECT * FROM DOC_NUM where Id_Num=" & Id_Num03, Config.SystemConnectionString)
                ' A Nothing table is treated the same as an empty result: the object is left
                ' unchanged.
                If Dt IsNot Nothing Then
                    ' Only the first row is used if more than one comes back.
                    If Dt.Rows.Count > 0 Then
                        ' Errors raised by the DataRow loader are already wrapped there.
                        Me.LlenarClase(Dt.Rows(0))
                    End If
                End If
            Catch ex As Exception
                ' When the DataRow loader fails, its message already starts with this same prefix,
                ' so the caller sees the prefix twice in a row.
                Dim Msg As String = String.Format("Error al llenar clase desde DATAROW {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Sub
        ''' <summary>
        ''' Every column named here must exist in Row; indexing by a missing name throws and the
        ''' whole load fails. NULL numeric columns leave the field's current value. NULL text
        ''' columns become "" because DBNull converts to an empty string. Single-letter flags keep
        ''' their defaults ("0"c or "N") when the stored text is blank.
        ''' </summary>
        Private Sub LlenarClase(ByVal Row As DataRow)

            Try
                ' A Nothing row goes to the Else branch, where the throw is caught by this
                ' method's own Catch and wrapped.
                If Row IsNot Nothing Then
                    ' Numeric columns are assigned from Object by implicit conversion. A non-NULL
                    ' value that does not fit the field type throws, and the load stops part way,
                    ' with earlier fields already set.
                    If Not IsDBNull(Row("Id_Num")) Then Me.m_Id_Num = Row("Id_Num")
                    If Not IsDBNull(Row("Cve_Doc")) Then Me.m_Cve_Doc = Row("Cve_Doc")
                    ' DBNull.ToString gives an empty string, so a NULL Dato_Num becomes "" instead
                    ' of failing.
                    Me.m_Dato_Num = Row("Dato_Num").ToString.Trim
                    ' A NULL C_Num keeps the value the field had before the load.
                    If Not IsDBNull(Row("C_Num")) Then Me.m_C_Num = Row("C_Num")
                    ' CChar keeps only the first character of the trimmed text.
                    If Not CStr(Row("O_Num").ToString.Trim) = String.Empty Then Me.m_O_Num = CChar(Row("O_Num").ToString.Trim)
                    If Not IsDBNull(Row("Coord_X")) Then Me.m_Coord_X = Row("Coord_X")
                    If Not IsDBNull(Row("Coord_Y")) Then Me.m_Coord_Y = Row("Coord_Y")
                    ' Unlike O_Num, Tipo_Sec has no blank check. The first character of the
                    ' trimmed text is taken directly.
                    Me.m_Tipo_Sec = CChar(Row("Tipo_Sec").ToString.Trim)
                    If Not IsDBNull(Row("Idx_Tab")) Then Me.m_Idx_Tab = Row("Idx_Tab")
                    ' A NULL Width keeps the current value, which is 112 on a fresh object.
                    If Not IsDBNull(Row("Width")) Then Me.m_Width = Row("Width")
                    ' Text columns without a blank check, such as Nom_Col, take the trimmed text
                    ' directly, so a NULL column overwrites any previous value with "".
                    Me.m_Nom_Col = Row("Nom_Col").ToString.Trim
                    Me.m_Valida = Row("Valida").ToString.Trim
                    Me.m_Cmp_Padre = Row("Cmp_Padre").ToString.Trim
                    Me.m_Cmp_Filtro = Row("Cmp_Filtro").ToString.Trim
                    If Not IsDBNull(Row("Plantilla")) Then Me.m_Plantilla = Row("Plantilla")
                    Me.m_Cmp_Binding = Row("Cmp_Binding").ToString.Trim
                    ' Llave keeps its current value when the stored text is blank. Otherwise the
                    ' whole trimmed text is taken, not only its first character.
                    If Not CStr(Row("Llave").ToString.Trim) = String.Empty Then Me.m_Llave = Row("Llave").ToString.Trim
                    If Not IsDBNull(Row("Tab_Bng")) Then Me.m_Tab_Bng = Row("Tab_Bng")
                    ' Oculto follows the same blank rule as Llave.
                    If Not CStr(Row("Oculto").ToString.Trim) = String.Empty Then Me.m_Oculto = Row("Oculto").ToString.Trim
                    ' Only "S", in either letter case and after trimming, gives True. NULL, blank
                    ' or any other text gives False, overwriting the field's starting value of
                    ' True.
                    Me.m_ActualizaChecka = (Row("ActualizaCheka").ToString.Trim.ToUpper = "S")
                    ' Unico is read here, but none of the insert or update scripts in this class
                    ' write it back.
                    If Not CStr(Row("Unico").ToString.Trim) = String.Empty Then m_Unico = CChar(Row("Unico").ToString.Trim)
                    Me.m_Formula = Row("Formula").ToString.Trim
                    Me.m_Letra = Row("Letra").ToString.Trim
                    If Not IsDBNull(Row("Ord_Calc")) Then Me.m_Ord_Calc = Row("Ord_Calc")
                    ' Solo_Lect keeps "N" when the stored text is blank.
                    If Not CStr(Row("Solo_Lect").ToString.Trim) = String.Empty Then Me.m_Solo_Lect = Row("Solo_Lect").ToString.Trim
                    ' m_Cmp_Base is a Char, so the trimmed string is narrowed to its first
                    ' character; m_Rel_Def below works the same way.
                    If Not CStr(Row("Cmp_Base").ToString.Trim) = String.Empty Then Me.m_Cmp_Base = Row("Cmp_Base").ToString.Trim
                    If Not CStr(Row("Rel_Def").ToString.Trim) = String.Empty Then Me.m_Rel_Def = Row("Rel_Def").ToString.Trim
                    ' Nombre is one of the keys of the second UPDATE statement in every update
                    ' script.
                    Me.m_Nombre = Row("Nombre").ToString.Trim
                    Me.m_Documentacion = Row("Documentacion").ToString.Trim
                    Me.m_Validacion_Esp = Row("Validacion_Esp").ToString.Trim
                    Me.m_Funcion_Esp = Row("Funcion_Esp").ToString.Trim
                    ' Funcion_Automatica keeps "N" when the stored text is blank.
                    If Not CStr(Row("Funcion_Automatica").ToString.Trim) = String.Empty Then Me.m_Funcion_Automatica = Row("Funcion_Automatica").ToString.Trim
                    If Not IsDBNull(Row("Link_Book")) Then Me.m_Link_Book = Row("Link_Book")
                    If Not IsDBNull(Row("Link_Vista")) Then Me.m_Link_Vista = Row("Link_Vista")
                    ' A NULL DefaultValue becomes "", the same value the constructors set, so
                    ' FindBy treats the loaded value as not given.
                    Me.m_DefValue = Row("DefaultValue").ToString.Trim
                    If Not IsDBNull(Row("Pag_Index")) Then Me.m_Pag_Index = Row("Pag_Index")
                    ' The stored value is converted to Boolean at run time; a bit 1 or any nonzero
                    ' number gives True.
                    If Not IsDBNull(Row("Totalizable")) Then Me.m_ToTotalizable = Row("Totalizable")
                    ' Column EntornoVariable goes into a field not declared in this class. The
                    ' update scripts write that field without quotes.
                    If Not IsDBNull(Row("EntornoVariable")) Then m_EnvironmentVariable = Row("EntornoVariable")
                    m_DisplayFormat = Row("DisplayFormat").ToString.Trim
                    ' The function parameter texts are set through their properties instead of
                    ' fields. A NULL column becomes "".
                    Me.FunctionInParameters = Row("FunctionInParameters").ToString.Trim
                    Me.FunctionOutParameters = Row("FunctionOutParameters").ToString.Trim
                Else
                    ' Reached only when Row is Nothing. The Catch below adds its prefix.
                    Throw New Exception("No existe el registro para llenar la clase")
                End If
            Catch ex As Exception
                ' Both failures wrapped here, a Nothing row and a failed column read, arrive with
                ' this prefix.
                Dim Msg As String = String.Format("Error al llenar clase desde DATAROW {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Sub

        ''' <summary>
        ''' Query-by-example search. Each property of Numero is compared with a freshly built
        ''' CLS_Doc_Num03, and only properties that differ from those defaults become AND-ed
        ''' conditions. A value equal to its default therefore cannot be searched for: C_Num 0,
        ''' Width 112, Llave "N", Oculto "N", O_Num "0" and empty strings are all ignored. Returns
        ''' Nothing, never an empty array, when Numero is Nothing or no row matches.
        ''' </summary>
        Public Shared Function FindBy(ByVal Numero As CLS_Doc_Num03) As CLS_Doc_Num03()

            ' Collects the AND-ed clauses. Each clause starts with a space, so the finished text
            ' can be appended after " WHERE ".
            Dim Condition As String = String.Empty
            ' N holds the baseline defaults. Its DefValue is String.Empty because every
            ' constructor sets it, and the DefValue comparison below calls ToString on it.
            Dim N As New CLS_Doc_Num03
            ' Filled by the query, and still Nothing if the query throws.
            Dim DT As DataTable
            ' Stays Nothing unless at least one row comes back. The function returns it that way
            ' for a Nothing argument and for an empty result.
            Dim Res As CLS_Doc_Num03() = Nothing

            Try
                ' For a Nothing argument, only a console line is written. The function then
                ' reaches its end without a Return and yields Nothing.
                If Numero IsNot Nothing Then

                    ' Numeric properties are compared directly with the same property of N, with
                    ' no trimming or case folding.
                    If Not (Numero.C_Num = N.C_Num) Then
                        ' Condition is empty only before the first clause, so this chooses between
                        ' the bare clause and the joined " And " form. The keyword's letter case
                        ' differs from clause to clause, which SQL ignores.
                        If Condition.Trim = String.Empty Then
                            Condition &= " C_Num=" & Numero.C_Num
                        Else
                            Condition &= " And C_Num=" & Numero.C_Num
                        End If
                    End If

                    ' Text properties are compared trimmed and upper-cased only to decide whether
                    ' to filter. The condition itself uses the untrimmed original, so the database
                    ' comparison decides case and spacing. Every text property except DefValue
                    ' must not be Nothing here; .Trim on Nothing throws, and the error comes out
                    ' through the wrapped message at the end.
                    If Not (Numero.Cmp_Binding.Trim.ToUpper = N.Cmp_Binding.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cmp_Binding='" & sqlEscape(Numero.Cmp_Binding) & "'"
                        Else
                            Condition &= " And Cmp_Binding='" & sqlEscape(Numero.Cmp_Binding) & "'"

                        End If
                    End If

                    ' Example: Cmp_Filtro "Zona" differs from the empty default, so the clause
                    ' Cmp_Filtro='Zona' is added.
                    If Not (Numero.Cmp_Filtro.Trim.ToUpper = N.Cmp_Filtro.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cmp_Filtro='" & sqlEscape(Numero.Cmp_Filtro) & "'"
                        Else
                            Condition &= " And Cmp_Filtro='" & sqlEscape(Numero.Cmp_Filtro) & "'"

                        End If
                    End If

                    If Not (Numero.Cmp_Padre.Trim.ToUpper = N.Cmp_Padre.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cmp_Padre='" & sqlEscape(Numero.Cmp_Padre) & "'"
                        Else
                            Condition &= " And Cmp_Padre='" & sqlEscape(Numero.Cmp_Padre) & "'"
                        End If
                    End If

                    ' CmpBase is a Char, so the comparison with N is exact, without trimming or
                    ' case folding.
                    If Not (Numero.CmpBase = N.CmpBase) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cmp_Base='" & sqlEscape(Numero.CmpBase) & "'"
                        Else
                            Condition &= " AND Cmp_Base='" & sqlEscape(Numero.CmpBase) & "'"
                        End If
                    End If

                    ' Coord_X and Coord_Y are ignored while 0, so a search cannot ask for position
                    ' 0.
                    If Not (Numero.Coord_X = N.Coord_X) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Coord_X=" & Numero.Coord_X
                        Else
                            Condition &= " AND Coord_X=" & Numero.Coord_X
                        End If
                    End If

                    If Not (Numero.Coord_Y = N.Coord_Y) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Coord_Y=" & Numero.Coord_Y
                        Else
                            Condition &= " And Coord_Y=" & Numero.Coord_Y
                        End If
                    End If

                    ' N's Cve_Doc and Tipo_Sec come from the base class, because this class does
                    ' not set them. Whatever that starting value is, it cannot be searched for.
                    If Not (Numero.Cve_Doc = N.Cve_Doc) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cve_Doc=" & Numero.Cve_Doc
                        Else
                            Condition &= " And Cve_Doc=" & Numero.Cve_Doc
                        End If
                    End If

                    ' Dato_Num must not be Nothing here. Trim on Nothing throws, and the error
                    ' comes out through the wrapped search message.
                    If Not (Numero.Dato_Num.Trim.ToUpper = N.Dato_Num.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Dato_Num='" & sqlEscape(Numero.Dato_Num) & "'"
                        Else
                            Condition &= " And Dato_Num='" & sqlEscape(Numero.Dato_Num) & "'"
                        End If
                    End If

                    ' DefValue is the only text property checked for Nothing before it is trimmed.
                    If Not (Numero.DefValue Is Nothing) AndAlso (Not (Numero.DefValue.ToString.Trim.ToUpper = N.DefValue.ToString.Trim.ToUpper)) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " DefaultValue='" & sqlEscape(Numero.DefValue) & "'"
                        Else
                            Condition &= " And DefaultValue='" & sqlEscape(Numero.DefValue) & "'"
                        End If
                    End If

                    If Not (Numero.Documentacion.Trim.ToUpper = N.Documentacion.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Documentacion='" & sqlEscape(Numero.Documentacion) & "'"
                        Else
                            Condition &= " And Documentacion='" & sqlEscape(Numero.Documentacion) & "'"
                        End If
                    End If

                    If Not (Numero.Formula.Trim.ToUpper = N.Formula.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Formula='" & sqlEscape(Numero.Formula) & "'"
                        Else
                            Condition &= " And Formula='" & sqlEscape(Numero.Formula) & "'"
                        End If
                    End If

                    ' FuncionAutomatica "n" trims and upper-cases to "N", the default, so it is
                    ' ignored just like "N".
                    If Not (Numero.FuncionAutomatica.Trim.ToUpper = N.FuncionAutomatica.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Funcion_Automatica='" & sqlEscape(Numero.FuncionAutomatica) & "'"
                        Else
                            Condition &= " And Funcion_Automatica='" & sqlEscape(Numero.FuncionAutomatica) & "'"
                        End If
                    End If

                    If Not (Numero.FuncionEsp.Trim.ToUpper = N.FuncionEsp.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Funcion_Esp='" & sqlEscape(Numero.FuncionEsp) & "'"
                        Else
                            Condition &= " And Funcion_Esp='" & sqlEscape(Numero.FuncionEsp) & "'"
                        End If
                    End If

                    ' Id_Num alone, for example 57, yields " WHERE  Id_Num=57".
                    If Not (Numero.Id_Num = N.Id_Num) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Id_Num=" & Numero.Id_Num
                        Else
                            Condition &= " And Id_Num=" & Numero.Id_Num
                        End If
                    End If

                    If Not (Numero.Idx_Tab = N.Idx_Tab) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Idx_Tab=" & Numero.Idx_Tab
                        Else
                            Condition &= " AND Idx_Tab=" & Numero.Idx_Tab
                        End If
                    End If

                    If Not (Numero.Letra.Trim.ToUpper = N.Letra.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Letra='" & sqlEscape(Numero.Letra) & "'"
                        Else
                            Condition &= " And Letra='" & sqlEscape(Numero.Letra) & "'"
                        End If
                    End If

                    If Not (Numero.LinkBook = N.LinkBook) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Link_Book=" & Numero.LinkBook
                        Else
                            Condition &= " And Link_Book=" & Numero.LinkBook
                        End If
                    End If

                    If Not (Numero.LinkVista = N.LinkVista) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Link_Vista=" & Numero.LinkVista
                        Else
                            Condition &= " And Link_Vista=" & Numero.LinkVista
                        End If
                    End If

                    ' Llave "n" or " N " folds to "N", the default, and adds no clause.
                    If Not (Numero.Llave.Trim.ToUpper = N.Llave.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Llave='" & sqlEscape(Numero.Llave) & "'"
                        Else
                            Condition &= " AND Llave='" & sqlEscape(Numero.Llave) & "'"
                        End If
                    End If

                    If Not (Numero.Nom_Col.Trim.ToUpper = N.Nom_Col.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Nom_Col='" & sqlEscape(Numero.Nom_Col) & "'"
                        Else
                            Condition &= " and Nom_Col='" & sqlEscape(Numero.Nom_Col) & "'"
                        End If
                    End If

                    If Not (Numero.Nombre.Trim.ToUpper = N.Nombre.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Nombre='" & sqlEscape(Numero.Nombre) & "'"
                        Else
                            Condition &= " AND Nombre='" & sqlEscape(Numero.Nombre) & "'"
                        End If
                    End If

                    ' O_Num is a Char, so its comparison with "0"c is exact and untrimmed.
                    If Not (Numero.O_Num = N.O_Num) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " O_Num='" & sqlEscape(Numero.O_Num) & "'"
                        Else
                            Condition &= " and O_Num='" & sqlEscape(Numero.O_Num) & "'"
                        End If
                    End If

                    ' Oculto "n" folds to "N" and is ignored, like Llave.
                    If Not (Numero.Oculto.Trim.ToUpper = N.Oculto.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Oculto='" & sqlEscape(Numero.Oculto) & "'"
                        Else
                            Condition &= " And Oculto='" & sqlEscape(Numero.Oculto) & "'"
                        End If
                    End If

                    ' Ord_Calc 0 is the default and adds no clause.
                    If Not (Numero.OrdenCalculo = N.OrdenCalculo) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Ord_Calc='" & Numero.OrdenCalculo & "'"
                        Else
                            Condition &= " And Ord_Calc='" & Numero.OrdenCalculo & "'"
                        End If
                    End If


                    If Not (Numero.Page_Index = N.Page_Index) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Pag_Index=" & Numero.Page_Index
                        Else
                            Condition &= " AND Pag_Index=" & Numero.Page_Index
                        End If
                    End If

                    ' Plantilla 0 is the default and adds no clause.
                    If Not (Numero.Plantilla = N.Plantilla) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Plantilla=" & Numero.Plantilla
                        Else
                            Condition &= " And Plantilla=" & Numero.Plantilla
                        End If
                    End If

                    If Not (Numero.Rel_Def = N.Rel_Def) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Rel_Def='" & sqlEscape(Numero.Rel_Def) & "'"
                        Else
                            Condition &= " and Rel_Def='" & sqlEscape(Numero.Rel_Def) & "'"
                        End If
                    End If

                    ' SoloLectura "n" folds to "N" and is ignored.
                    If Not (Numero.SoloLectura.Trim.ToUpper = N.SoloLectura.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Solo_Lect='" & sqlEscape(Numero.SoloLectura) & "'"
                        Else
                            Condition &= " and Solo_Lect='" & sqlEscape(Numero.SoloLectura) & "'"
                        End If
                    End If

                    ' Tab_Bng 0 is the default and adds no clause.
                    If Not (Numero.Tab_Bng = N.Tab_Bng) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Tab_Bng=" & Numero.Tab_Bng
                        Else
                            Condition &= " AND Tab_Bng=" & Numero.Tab_Bng
                        End If
                    End If

                    ' Tipo_Sec is compared as it stands with N's value, without trimming or case
                    ' folding.
                    If Not (Numero.Tipo_Sec = N.Tipo_Sec) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Tipo_Sec='" & sqlEscape(Numero.Tipo_Sec) & "'"
                        Else
                            Condition &= " And Tipo_Sec='" & sqlEscape(Numero.Tipo_Sec) & "'"
                        End If
                    End If

                    If Not (Numero.Valida.Trim.ToUpper = N.Valida.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Valida='" & sqlEscape(Numero.Valida) & "'"
                        Else
                            Condition &= " AND Valida='" & sqlEscape(Numero.Valida) & "'"
                        End If
                    End If

                    If Not (Numero.ValidacionEsp.Trim.ToUpper = N.ValidacionEsp.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Validacion_Esp='" & sqlEscape(Numero.ValidacionEsp) & "'"
                        Else
                            Condition &= " AND Validacion_Esp='" & sqlEscape(Numero.ValidacionEsp) & "'"
                        End If
                    End If

                    ' Width 0 differs from the default and is therefore filtered. Only the default
                    ' value is skipped.
                    If Not (Numero.Width = N.Width) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Width=" & Numero.Width
                        Else
                            Condition &= " and Width='" & Numero.Width & "'"
                        End If
                    End If

                    ' With no differing property Condition stays empty, so the SELECT has no WHERE
                    ' and returns every DOC_NUM row. Example: a new instance with only C_Num = 3
                    ' and Coord_X = 40 set yields " WHERE  C_Num=3 AND Coord_X=40".
                    If Not Condition.Trim = String.Empty Then Condition = " WHERE " & Condition
                    ' The search runs only against the system connection string from Config.
                    DT = SqlHelper.ExecuteDataTable("SELECT * FROM DOC_NUM" & Condition, Config.SystemConnectionString)
                    ' An empty table leaves Res as Nothing, which is what the caller receives.
                    If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                        ' ReDim Res(-1) makes a zero-length array. Each row then grows it by one,
                        ' and every ReDim Preserve copies the whole array.
                        ReDim Res(-1)
                        ' Rows are added in the order the table returns them. The SELECT has no
                        ' ORDER BY.
                        For Each DRw As DataRow In DT.Rows
                            ReDim Preserve Res(Res.Length)
                            ' Each row goes through the DataRow constructor, which reads every
                            ' column by name, so this query must keep returning all of them.
                            Res(Res.Length - 1) = New CLS_Doc_Num03(DRw)
                        Next
                        ' Returns an array with one loaded object for each row.
                        Return Res
                    End If
                Else
                    ' After this line the function ends without a Return and yields Nothing.
                    Console.WriteLine("No se proporcionaron criterios")
                End If
            Catch ex As Exception
                ' Covers the failures from trimming a Nothing property, from the query, and from
                ' loading each row.
                Dim MSG As String = String.Format("Error al buscar Campo Num?rico {0}", ex.Message)
                Console.WriteLine(MSG)
                Throw New Exception(MSG)
            End Try
        End Function

        ''' <summary>
        ''' Same search rules as FindBy, including the default values it cannot filter on. It reads
        ''' only six columns and fills a light object: Id_Num, Dato_Num, Nombre, Tipo_Sec and
        ''' Idx_Tab are set, and every other property keeps its constructor default. Passing one of
        ''' these results to Update would write those defaults over the stored row.
        ''' </summary>
        Public Shared Function SimpleHelp_FindBy(ByVal Numero As CLS_Doc_Num03) As CLS_Doc_Num03()

            ' Builds its clauses from the same baseline and in the same order as FindBy. Only the
            ' selected columns and the way results are built differ.
            Dim Condition As String = String.Empty
            ' A fresh object from the parameterless constructor runs no query, so building this
            ' baseline does not touch the database.
            Dim N As New CLS_Doc_Num03
            Dim DT As DataTable
            Dim Res As CLS_Doc_Num03() = Nothing

            Try
                If Numero IsNot Nothing Then

                    If Not (Numero.C_Num = N.C_Num) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " C_Num=" & Numero.C_Num
                        Else
                            Condition &= " And C_Num=" & Numero.C_Num
                        End If
                    End If

                    If Not (Numero.Cmp_Binding.Trim.ToUpper = N.Cmp_Binding.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cmp_Binding='" & sqlEscape(Numero.Cmp_Binding) & "'"
                        Else
                            Condition &= " And Cmp_Binding='" & sqlEscape(Numero.Cmp_Binding) & "'"

                        End If
                    End If

                    If Not (Numero.Cmp_Filtro.Trim.ToUpper = N.Cmp_Filtro.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cmp_Filtro='" & sqlEscape(Numero.Cmp_Filtro) & "'"
                        Else
                            Condition &= " And Cmp_Filtro='" & sqlEscape(Numero.Cmp_Filtro) & "'"

                        End If
                    End If

                    If Not (Numero.Cmp_Padre.Trim.ToUpper = N.Cmp_Padre.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cmp_Padre='" & sqlEscape(Numero.Cmp_Padre) & "'"
                        Else
                            Condition &= " And Cmp_Padre='" & sqlEscape(Numero.Cmp_Padre) & "'"
                        End If
                    End If

                    If Not (Numero.CmpBase = N.CmpBase) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cmp_Base='" & sqlEscape(Numero.CmpBase) & "'"
                        Else
                            Condition &= " AND Cmp_Base='" & sqlEscape(Numero.CmpBase) & "'"
                        End If
                    End If

                    If Not (Numero.Coord_X = N.Coord_X) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Coord_X=" & Numero.Coord_X
                        Else
                            Condition &= " AND Coord_X=" & Numero.Coord_X
                        End If
                    End If

                    If Not (Numero.Coord_Y = N.Coord_Y) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Coord_Y=" & Numero.Coord_Y
                        Else
                            Condition &= " And Coord_Y=" & Numero.Coord_Y
                        End If
                    End If

                    If Not (Numero.Cve_Doc = N.Cve_Doc) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Cve_Doc=" & Numero.Cve_Doc
                        Else
                            Condition &= " And Cve_Doc=" & Numero.Cve_Doc
                        End If
                    End If

                    If Not (Numero.Dato_Num.Trim.ToUpper = N.Dato_Num.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Dato_Num='" & sqlEscape(Numero.Dato_Num) & "'"
                        Else
                            Condition &= " And Dato_Num='" & sqlEscape(Numero.Dato_Num) & "'"
                        End If
                    End If

                    ' Same Nothing guard for DefValue as in FindBy.
                    If Not (Numero.DefValue Is Nothing) AndAlso (Not (Numero.DefValue.ToString.Trim.ToUpper = N.DefValue.ToString.Trim.ToUpper)) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " DefaultValue='" & sqlEscape(Numero.DefValue) & "'"
                        Else
                            Condition &= " And DefaultValue='" & sqlEscape(Numero.DefValue) & "'"
                        End If
                    End If

                    If Not (Numero.Documentacion.Trim.ToUpper = N.Documentacion.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Documentacion='" & sqlEscape(Numero.Documentacion) & "'"
                        Else
                            Condition &= " And Documentacion='" & sqlEscape(Numero.Documentacion) & "'"
                        End If
                    End If

                    If Not (Numero.Formula.Trim.ToUpper = N.Formula.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Formula='" & sqlEscape(Numero.Formula) & "'"
                        Else
                            Condition &= " And Formula='" & sqlEscape(Numero.Formula) & "'"
                        End If
                    End If

                    If Not (Numero.FuncionAutomatica.Trim.ToUpper = N.FuncionAutomatica.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Funcion_Automatica='" & sqlEscape(Numero.FuncionAutomatica) & "'"
                        Else
                            Condition &= " And Funcion_Automatica='" & sqlEscape(Numero.FuncionAutomatica) & "'"
                        End If
                    End If

                    If Not (Numero.FuncionEsp.Trim.ToUpper = N.FuncionEsp.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Funcion_Esp='" & sqlEscape(Numero.FuncionEsp) & "'"
                        Else
                            Condition &= " And Funcion_Esp='" & sqlEscape(Numero.FuncionEsp) & "'"
                        End If
                    End If

                    If Not (Numero.Id_Num = N.Id_Num) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Id_Num=" & Numero.Id_Num
                        Else
                            Condition &= " And Id_Num=" & Numero.Id_Num
                        End If
                    End If

                    If Not (Numero.Idx_Tab = N.Idx_Tab) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Idx_Tab=" & Numero.Idx_Tab
                        Else
                            Condition &= " AND Idx_Tab=" & Numero.Idx_Tab
                        End If
                    End If

                    If Not (Numero.Letra.Trim.ToUpper = N.Letra.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Letra='" & sqlEscape(Numero.Letra) & "'"
                        Else
                            Condition &= " And Letra='" & sqlEscape(Numero.Letra) & "'"
                        End If
                    End If

                    If Not (Numero.LinkBook = N.LinkBook) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Link_Book=" & Numero.LinkBook
                        Else
                            Condition &= " And Link_Book=" & Numero.LinkBook
                        End If
                    End If

                    If Not (Numero.LinkVista = N.LinkVista) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Link_Vista=" & Numero.LinkVista
                        Else
                            Condition &= " And Link_Vista=" & Numero.LinkVista
                        End If
                    End If

                    If Not (Numero.Llave.Trim.ToUpper = N.Llave.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Llave='" & sqlEscape(Numero.Llave) & "'"
                        Else
                            Condition &= " AND Llave='" & sqlEscape(Numero.Llave) & "'"
                        End If
                    End If

                    If Not (Numero.Nom_Col.Trim.ToUpper = N.Nom_Col.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Nom_Col='" & sqlEscape(Numero.Nom_Col) & "'"
                        Else
                            Condition &= " and Nom_Col='" & sqlEscape(Numero.Nom_Col) & "'"
                        End If
                    End If

                    If Not (Numero.Nombre.Trim.ToUpper = N.Nombre.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Nombre='" & sqlEscape(Numero.Nombre) & "'"
                        Else
                            Condition &= " AND Nombre='" & sqlEscape(Numero.Nombre) & "'"
                        End If
                    End If

                    If Not (Numero.O_Num = N.O_Num) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " O_Num='" & sqlEscape(Numero.O_Num) & "'"
                        Else
                            Condition &= " and O_Num='" & sqlEscape(Numero.O_Num) & "'"
                        End If
                    End If

                    If Not (Numero.Oculto.Trim.ToUpper = N.Oculto.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Oculto='" & sqlEscape(Numero.Oculto) & "'"
                        Else
                            Condition &= " And Oculto='" & sqlEscape(Numero.Oculto) & "'"
                        End If
                    End If

                    If Not (Numero.OrdenCalculo = N.OrdenCalculo) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Ord_Calc='" & Numero.OrdenCalculo & "'"
                        Else
                            Condition &= " And Ord_Calc='" & Numero.OrdenCalculo & "'"
                        End If
                    End If


                    If Not (Numero.Page_Index = N.Page_Index) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Pag_Index=" & Numero.Page_Index
                        Else
                            Condition &= " AND Pag_Index=" & Numero.Page_Index
                        End If
                    End If

                    If Not (Numero.Plantilla = N.Plantilla) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Plantilla=" & Numero.Plantilla
                        Else
                            Condition &= " And Plantilla=" & Numero.Plantilla
                        End If
                    End If

                    If Not (Numero.Rel_Def = N.Rel_Def) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Rel_Def='" & sqlEscape(Numero.Rel_Def) & "'"
                        Else
                            Condition &= " and Rel_Def='" & sqlEscape(Numero.Rel_Def) & "'"
                        End If
                    End If

                    If Not (Numero.SoloLectura.Trim.ToUpper = N.SoloLectura.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Solo_Lect='" & sqlEscape(Numero.SoloLectura) & "'"
                        Else
                            Condition &= " and Solo_Lect='" & sqlEscape(Numero.SoloLectura) & "'"
                        End If
                    End If

                    If Not (Numero.Tab_Bng = N.Tab_Bng) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Tab_Bng=" & Numero.Tab_Bng
                        Else
                            Condition &= " AND Tab_Bng=" & Numero.Tab_Bng
                        End If
                    End If

                    If Not (Numero.Tipo_Sec = N.Tipo_Sec) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Tipo_Sec='" & sqlEscape(Numero.Tipo_Sec) & "'"
                        Else
                            Condition &= " And Tipo_Sec='" & sqlEscape(Numero.Tipo_Sec) & "'"
                        End If
                    End If

                    If Not (Numero.Valida.Trim.ToUpper = N.Valida.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Valida='" & sqlEscape(Numero.Valida) & "'"
                        Else
                            Condition &= " AND Valida='" & sqlEscape(Numero.Valida) & "'"
                        End If
                    End If

                    If Not (Numero.ValidacionEsp.Trim.ToUpper = N.ValidacionEsp.Trim.ToUpper) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Validacion_Esp='" & sqlEscape(Numero.ValidacionEsp) & "'"
                        Else
                            Condition &= " AND Validacion_Esp='" & sqlEscape(Numero.ValidacionEsp) & "'"
                        End If
                    End If

                    If Not (Numero.Width = N.Width) Then
                        If Condition.Trim = String.Empty Then
                            Condition &= " Width=" & Numero.Width
                        Else
                            Condition &= " and Width='" & Numero.Width & "'"
                        End If
                    End If

                    ' As in FindBy, with no differing property the SELECT has no WHERE and returns
                    ' every DOC_NUM row.
                    If Not Condition.Trim = String.Empty Then Condition = " WHERE " & Condition
                    ' The WHERE clause may name any DOC_NUM column, even columns not in this
                    ' select list, because the filter applies to the table, not to the returned
                    ' columns.
                    DT = SqlHelper.ExecuteDataTable("SELECT Id_Num, Cve_Doc, Dato_Num, Nombre, Tipo_Sec, Idx_Tab FROM DOC_NUM" & Condition, Config.SystemConnectionString)
                    ' An empty table leaves Res as Nothing, and the caller receives that.
                    If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
                        ReDim Res(-1)
                        For Each DRw As DataRow In DT.Rows
                            ReDim Preserve Res(Res.Length)
                            ' Built with the parameterless constructor instead of New
                            ' CLS_Doc_Num03(DRw). The DataRow loader reads columns that this
                            ' narrow SELECT does not return and would fail on the first missing
                            ' one.
                            Res(Res.Length - 1) = New CLS_Doc_Num03
                            With Res(Res.Length - 1)
                                ' Id_Num is read without a DBNull check, so a NULL Id_Num makes
                                ' this assignment throw.
                                .Id_Num = DRw("Id_Num")
                                ' DBNull.ToString gives "", so a NULL Dato_Num or Nombre becomes
                                ' an empty string.
                                .Dato_Num = DRw("Dato_Num").ToString.Trim
                                .Nombre = DRw("Nombre").ToString.Trim
                                ' Keeps only the first character of the trimmed text, as the full
                                ' loader does.
                                .Tipo_Sec = CChar(DRw("Tipo_Sec").ToString.Trim)
                                ' A NULL Idx_Tab leaves 0 from the constructor.
                                If Not IsDBNull(DRw("Idx_Tab")) Then .Idx_Tab = DRw("Idx_Tab")
                            End With
                        Next
                        ' Returns an array with one light object for each row.
                        Return Res
                    End If
                Else
                    ' After this line the function ends without a Return and yields Nothing.
                    Console.WriteLine("No se proporcionaron criterios")
                End If
            Catch ex As Exception
                ' Covers the failures from trimming a Nothing property, from the query, and from a
                ' NULL Id_Num.
                Dim MSG As String = String.Format("Error al buscar Campo Num?rico {0}", ex.Message)
                Console.WriteLine(MSG)
                Throw New Exception(MSG)
            End Try
        End Function


#End Region

#Region "Funciones para obtener las letras de las columnas de excel"
        ''' <summary>
        ''' Turns a zero-based column position into a spreadsheet column letter: 0 gives "A" and 25
        ''' gives "Z".
        ''' </summary>
        Public Shared Function GetLetter(ByVal Counter As Int16) As String
            Try
                ' Counter is an Int16, so inputs run from -32768 to 32767. Only 0 to 25 take the
                ' single-letter path.
                If (Counter >= 0) AndAlso (Counter < 26) Then
                    ' Asc("A") is 65, so Counter 3 gives Chr(68), which is "D".
                    Return Chr(Asc("A") + Counter)
                Else
                    ' From 26 on, two letters are built. X picks the first letter (1 = "A") and Y
                    ' the second (0 = "A"). Example: 26 gives X 1, Y 0, so "AA"; 27 gives "AB"; 52
                    ' gives X 2, Y 0, so "BA".
                    Dim X As UInt16 = Counter \ 26
                    ' Any negative Counter makes X or Y negative. Assigning that to UInt16 throws
                    ' an overflow, which comes out through the Catch below. Example: -1 gives X 0
                    ' but Y -1.
                    Dim Y As UInt16 = Counter Mod 26
                    ' Asc("A") - 1 is 64, so X 1 maps to "A" and X 26 maps to "Z". The largest
                    ' Counter that keeps both letters between A and Z is 701: X 26 and Y 25 give
                    ' "ZZ".
                    Return Chr(Asc("A") - 1 + X) & Chr(Asc("A") + Y)
                End If
            Catch ex As Exception
                ' Message text for any failure, including the overflow on negative input.
                Dim MSG As String = String.Format("Error en función para obtener las letras de columnas excel. El error es: {0}", ex.Message)
                Console.WriteLine(MSG)
                Throw New Exception(MSG)
            End Try

        End Function
#End Region

    End Class

End Namespace
