Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' One field of a posting configuration (book dbCONF_CAPTURAScampos), as InternalBooks.CLS_PolicyFieldConfigDAL reads and writes it.
    ''' </summary>
    Public Class CLS_PolicyFieldConfigInfo
        ''' <summary>Section types of a configuration field.</summary>
        Public Class cSectionType
            ''' <summary>The field that groups the captures (CLS_PolicyDAL.GetGroupField).</summary>
            Public Const GroupInfo As String = "GroupInfo"
        End Class

        Public Property Id As Integer
        Public Property ConfigurationId As Integer
        Public Property FieldName As String = String.Empty
        Public Property FieldType As String = String.Empty
        Public Property SectionType As String = String.Empty
        Public Property IsCharge As Boolean
        Public Property IsCredit As Boolean
        Public Property IsGroup As Boolean
        Public Property IsIdCaptura As Boolean
    End Class
End Namespace
