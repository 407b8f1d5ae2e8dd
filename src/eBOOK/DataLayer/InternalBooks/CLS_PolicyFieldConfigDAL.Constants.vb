Namespace eBook.DataLayer.InternalBooks
    ''' <summary>Columns of the book dbCONF_CAPTURAScampos.</summary>
    Partial Public Class CLS_PolicyFieldConfigDAL

        ''' <summary>Columns of a configuration field.</summary>
        Public NotInheritable Class Fields
            Public Const cfg_idconfig As String = "cfg_idconfig"
            Public Const cfg_fieldname As String = "cfg_fieldname"
            Public Const cfg_fieldtype As String = "cfg_fieldtype"
            Public Const cfg_sectiontype As String = "cfg_sectiontype"
            Public Const cfg_charge As String = "cfg_charge"
            Public Const cfg_credit As String = "cfg_credit"
            Public Const cfg_groupfield As String = "cfg_groupfield"
            Public Const cfg_isidcaptura As String = "cfg_isidcaptura"
        End Class

        ''' <summary>Fixed fields of a book's table.</summary>
        Public NotInheritable Class SystemFields
            ''' <summary>The document number, the row's key in the book engine.</summary>
            Public Const ID As String = Functions.PrimaryKey
        End Class

    End Class
End Namespace
