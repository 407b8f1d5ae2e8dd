Namespace eBOOK.DataLayer
    Partial Public Class CLS_HEADERDETAIL_IMPORT
        ''' <summary>A setup with no values, the baseline FindBy compares criteria against.</summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Names the setup book's header table (column CLS_FormatoCampoDinamico.ColumnName) and detail
        ''' table (column CLS_AtributoDinamico.ColumnName) from the book catalogue.
        ''' </summary>
        Public Shared ReadOnly Property GetConfigHeaderInsert As String
            Get
                Return "SELECT " & CLS_FormatoCampoDinamico.ColumnName & ", " & CLS_AtributoDinamico.ColumnName & " FROM p_Bloques WHERE Nombre_bloq = '" & BookName & "'"
            End Get
        End Property
    End Class

    Partial Public Class CLS_HeaderDetailImportFieldConfiguration
        ''' <summary>Setup column holding the book the import writes into.</summary>
        Public Const ColumnName As String = "Actualizb_LibroImportacionId"
        Public Const ColumnNameType As String = "ConfigType"
        Public Const ColumnNameSourceField As String = "SourceField"
        Public Const ColumnNameTargetField As String = "TargetField"
    End Class

    ''' <summary>Column names of a header-detail import setup: the header side.</summary>
    Public NotInheritable Class CLS_AtributoDinamico
        ''' <summary>Catalogue column naming the setup book's detail table.</summary>
        Public Const ColumnName As String = "NOMBRE_DET"
        ''' <summary>Setup column holding the book whose header rows are imported.</summary>
        Public Const ColumnNameTo As String = "Actualizb_AtributoId"
        Public Const COLUMNID As String = "Id"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>Column names of a header-detail import setup: the detail side.</summary>
    Public NotInheritable Class CLS_FormatoCampoDinamico
        ''' <summary>Catalogue column naming the setup book's header table.</summary>
        Public Const ColumnName As String = "NOMBRE_ALT"
        ''' <summary>Setup column holding the book whose rows become the imported details.</summary>
        Public Const ColumnNameTo As String = "Actualizb_FormatoCampoDinamicoId"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>The kinds of field mapping, upper-case: ConfigType is compared trimmed and upper-cased.</summary>
    Public NotInheritable Class CLS_HEADERDETAIL_IMPORT_FieldConfigType
        ''' <summary>A header import column copied into the destination header.</summary>
        Public Const FromSource As String = "FROMSOURCE"
        ''' <summary>A detail import column copied into the destination detail.</summary>
        Public Const AtSource As String = "ATSOURCE"
        ''' <summary>A pair of columns joining the detail import rows to their destination header.</summary>
        Public Const JoinSource As String = "JOINSOURCE"

        Private Sub New()
        End Sub
    End Class
End Namespace
