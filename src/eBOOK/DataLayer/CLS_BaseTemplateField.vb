Namespace eBOOK.DataLayer
    ''' <summary>
    ''' Abstract base: only derived field classes can be created, through the protected constructor.
    ''' </summary>
    Public MustInherit Class CLS_BaseTemplateField

#Region "Constructor(es)"
        Protected Sub New()
            ' Both function parameter lists start empty rather than Nothing, so derived classes
            ' can read or append to them without a null check.
            FunctionInParameters = String.Empty
            FunctionOutParameters = String.Empty
        End Sub

#End Region

#Region "Miembro(s)"
        Protected m_Cve_Doc As Integer
        Public Property Cve_Doc() As Integer
            Get
                Return m_Cve_Doc
            End Get
            Set(ByVal Value As Integer)
                m_Cve_Doc = Value
            End Set
        End Property

        Protected m_Tipo_Sec As Char = String.Empty
        Public Property Tipo_Sec() As Char
            Get
                Return m_Tipo_Sec
            End Get
            Set(ByVal Value As Char)
                m_Tipo_Sec = Value
            End Set
        End Property

        Protected m_Nombre As String = String.Empty
        Public Property Nombre() As String
            Get
                Return m_Nombre
            End Get
            Set(ByVal Value As String)
                m_Nombre = Value
            End Set
        End Property

        ''' <summary>
        ''' Declared without a type, so the field and property are Object and can hold a default of
        ''' any kind; readers must convert it themselves.
        ''' </summary>
        Protected m_DefValue
        Public Property DefValue()
            Get
                Return m_DefValue
            End Get
            Set(ByVal Value)
                m_DefValue = Value
            End Set
        End Property

        Protected m_EnvironmentVariable As Integer
        Public Property EnvironmentVariable() As Integer
            Get
                Return m_EnvironmentVariable
            End Get
            Set(ByVal Value As Integer)
                m_EnvironmentVariable = Value
            End Set
        End Property

        ''' <summary>
        ''' Unico starts as the character "0" unless a caller sets it.
        ''' </summary>
        Protected m_Unico As Char = "0"
        Public Property Unico() As Char
            Get
                Return m_Unico
            End Get
            Set(ByVal Value As Char)
                m_Unico = Value
            End Set
        End Property

        Protected m_DisplayFormat As String = String.Empty
        Public Property DisplayFormat As String
            Get
                Return m_DisplayFormat
            End Get
            Set(value As String)
                m_DisplayFormat = value
            End Set
        End Property

        ''' <summary>
        ''' Para el campo se tiene definida una función
        ''' con sus propios parámetros
        ''' </summary>
        Public Property FunctionInParameters As String

        ''' <summary>
        ''' Lista de parámetros que nos proporciona la función
        ''' De los que sólo nos quedaremos con el último que
        ''' contendrá el valor de retorno de la función
        ''' </summary>
        Public Property FunctionOutParameters As String

        ''' <summary>
        ''' Campo que proporciona el administrador del documento
        ''' para indicar si se debe actualizar la checka del documento
        ''' por el cambio del valor de este campo
        ''' </summary>
        Public Property ActualizaChecka As Boolean = CBool(p.a(-941416133))

#End Region

    End Class
End Namespace
