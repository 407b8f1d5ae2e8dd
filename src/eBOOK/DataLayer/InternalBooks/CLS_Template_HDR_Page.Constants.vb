Namespace eBook.DataLayer.InternalBooks
    ''' <summary>Columns of the book TemplatePages_Sist.</summary>
    Partial Public Class CLS_Template_HDR_Page

        ''' <summary>Columns of a template page.</summary>
        Public NotInheritable Class Semantica
            ''' <summary>The document number, the row's key in the book engine.</summary>
            Public Const KEY_ID As String = Functions.PrimaryKey
            Public Const KEY_ID_Template As String = "TemplateId"
            Public Const Nombre_Pagina As String = "Nombre_Pagina"
            Public Const Numero_Pagina_Txt As String = "Numero_Pagina_Txt"
            Public Const numero_pagina As String = "Numero_Pagina"
        End Class

    End Class
End Namespace
