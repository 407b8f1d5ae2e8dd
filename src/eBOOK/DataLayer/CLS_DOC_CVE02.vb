Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

Namespace eBOOK.DataLayer
    ''' <summary>
    ''' The key fields of a template (table DOC_CVE), sibling of CLS_DOC_GRL01 (general fields) and
    ''' CLS_Doc_Num03 (numeric fields). It writes the statements that CLS_Template and CLS_BookVirtual
    ''' put in their batches: a field is found by its template, section type and column name.
    ''' </summary>
    Public Class CLS_DOC_CVE02

        Public Property ConnectionString As String

        ''' <summary>Insert of the field; CLS_Template puts its not-exists guard before it.</summary>
        Public Function GetInsertScript(ByVal Field As CLS_TemplateFieldInfo) As String
            Return "INSERT INTO DOC_CVE (Cve_Doc, Tipo_Sec, Nom_Col, Dato_Cve, Coord_X, Coord_Y, Idx_Tab) VALUES (" &
                Field.TemplateId & ", " & SqlQuote(Field.SectionType) & ", " & SqlQuote(Field.FieldName) & ", " &
                SqlQuote(Field.Description) & ", " & Field.Coord_X & ", " & Field.Coord_Y & ", " & Field.TabIndex & ")"
        End Function

        Public Function GetUpdateScript(ByVal Field As CLS_TemplateFieldInfo) As String
            Return GetUpdateScript(Field, False)
        End Function

        ''' <summary>
        ''' Update of the field's label and place. With byCheckaModule, as in its siblings, only rows
        ''' not yet marked as updated in the Checka module (ActualizaCheka = 'N') change.
        ''' </summary>
        Public Function GetUpdateScript(ByVal Field As CLS_TemplateFieldInfo, ByVal byCheckaModule As Boolean) As String
            Return "UPDATE DOC_CVE SET Dato_Cve = " & SqlQuote(Field.Description) & ", Coord_X = " & Field.Coord_X &
                ", Coord_Y = " & Field.Coord_Y & ", Idx_Tab = " & Field.TabIndex &
                " WHERE Cve_Doc = " & Field.TemplateId & " AND Tipo_Sec = " & SqlQuote(Field.SectionType) &
                " AND Nom_Col = " & SqlQuote(Field.FieldName) & If(byCheckaModule, " AND ActualizaCheka = 'N'", String.Empty)
        End Function

    End Class
End Namespace
