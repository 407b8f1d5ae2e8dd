Namespace eBOOK.DataLayer
    ''' <summary>
    ''' Enumerations of the book engine, reached as ModEnums.X or unqualified.
    ''' </summary>
    Public Module ModEnums

        ''' <summary>How a book field's value is written (Functions.InsertinBook/UpdateinBook).</summary>
        Public Enum FieldType
            Texto
            Numero
            Clave
            SiNo
            Fecha
        End Enum

        ''' <summary>
        ''' Default books reached by id. Each value must be the book's id in the catalogue
        ''' (p_Bloques.Cve_bloq), as the create script registers that book.
        ''' </summary>
        Public Enum DefaultBooks
            eCountry = 1000
        End Enum

        ''' <summary>Kind of a relational help (CLS_IDRELACIONAL.Tipo_Ayuda).</summary>
        Public Enum HelpType
            Multiple
            Unique
        End Enum

        ''' <summary>Section of a book a field belongs to.</summary>
        Public Enum eSectionType
            Header
            Detail
        End Enum

    End Module
End Namespace
