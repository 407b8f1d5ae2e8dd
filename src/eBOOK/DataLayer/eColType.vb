Namespace eBOOK.DataLayer
    ''' <summary>
    ''' The column types of a virtual book's import settings (TB_FILES_VIRTUAL_CONF.Tip_Col,
    ''' SYS_DYNAMIC_IMPORT.COLUMN_TYPE_TX) and its include mark, as upper-case text: the values are
    ''' compared with upper-cased column text.
    ''' </summary>
    Public NotInheritable Class eColType
        Public Const NUM_STR As String = "NUM"
        Public Const NUMERIC_STR As String = "NUMERIC"
        Public Const CHAR_STR As String = "CHAR"
        Public Const SYSDATE_STR As String = "SYSDATE"
        Public Const DATE_STR As String = "DATE"
        Public Const DATE_NOTVALID_STR As String = "DATE_NOTVALID"
        Public Const NO_CONFIGURADO_STR As String = "NO_CONFIGURADO"
        Public Const DATE_VALID_STR As String = "DATE_VALID"
        Public Const CADENA_STR As String = "CADENA"
        Public Const NUMERIC_NOT_NEGATIVE_STR As String = "NUMERIC_NOT_NEGATIVE"
        Public Const FOLIO_STR As String = "FOLIO"
        Public Const CADENA_NOT_NULL_STR As String = "CADENA_NOT_NULL"
        Public Const NUMERIC_POSITIVO_STR As String = "NUMERIC_POSITIVO"
        Public Const FILENAME_STR As String = "FILENAME"
        Public Const NUM_PROGRESIVE_STR As String = "NUM_PROGRESIVE"
        ''' <summary>A column the import includes (SYS_DYNAMIC_IMPORT.INCLUDE_YN).</summary>
        Public Const IN_RAR_STR As String = "Y"

        Private Sub New()
        End Sub
    End Class
End Namespace
