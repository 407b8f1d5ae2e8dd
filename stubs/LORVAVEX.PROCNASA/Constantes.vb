' Stand-in for the maker's PROCNASA library: the constant holders Constantes (SQL fragments and
' messages for FindBy-style queries) and Constants (status values).

Partial Public NotInheritable Class Constantes

    ''' <summary>Pieces of a WHERE clause built condition by condition.</summary>
    Public NotInheritable Class CONSTANTES_FINDBY
        Public Const AND_CLAUSE As String = " AND "
        ''' <summary>{0} column, {1} number.</summary>
        Public Const WHERE_FIELD_IGUAL_VALUE As String = "{0} = {1}"
        ''' <summary>{0} column, {1} text already escaped (quotes are added here).</summary>
        Public Const WHERE_FIELD_LIKE_VALUE As String = "{0} LIKE '%{1}%'"
        ''' <summary>{0} column.</summary>
        Public Const WHERE_FIELD_IS_NOT_NULL As String = "{0} IS NOT NULL"
    End Class

    Public NotInheritable Class FORMATO_SENTENCIAS_SQL
        ''' <summary>{0} table, {1} condition.</summary>
        Public Const SELECT_ALL_FROM_ID As String = "SELECT * FROM {0} WHERE {1}"
    End Class

    Public NotInheritable Class MENSAJE_COMUNES
        Public Const OBJECT_ENTRY_IS_NOTHING As String = "El objeto de entrada no puede ser nulo."
    End Class

End Class

Public NotInheritable Class Constants
    ''' <summary>Status of an active record (inactive is 0).</summary>
    Public Const ACTIVO As String = "1"
End Class
