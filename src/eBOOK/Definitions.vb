Namespace eBOOK
    ''' <summary>
    ''' Pieces of the WHERE clause that InternalBooks/CLS_BookTreeStructFields.FindBy builds condition
    ''' by condition: {0} is a column, {1} its value.
    ''' </summary>
    Public NotInheritable Class Definitions

        Public NotInheritable Class KEYS
            ''' <summary>Joins two conditions.</summary>
            Public Const AND_WHERE As String = " AND "
        End Class

        ''' <summary>{1} a number.</summary>
        Public Const LIKE_STATEMENT As String = "[{0}] = {1}"
        ''' <summary>{1} a text, its quotes already doubled; matched anywhere, ignoring case.</summary>
        Public Const UPPER_LIKE_STATEMENT As String = "UPPER([{0}]) LIKE UPPER('%{1}%')"
        ''' <summary>Last condition: the row has an id.</summary>
        Public Const SQL_DISTINCT As String = "[{0}] IS NOT NULL"

    End Class
End Namespace
