Namespace eBOOK.DataLayer
    Partial Public Class CLS_Doc_Num03
        ''' <summary>The head of Insert's statement: GetInsertScript gives its values, in this order.</summary>
        Friend Const InsertInto As String = "INSERT INTO DOC_NUM (Cve_Doc, Dato_Num, C_Num, O_Num, Coord_X, Coord_Y, Tipo_Sec, Idx_Tab, Width, Nom_Col, Valida, Cmp_Padre, Cmp_Filtro, Plantilla, Cmp_Binding, Llave, Tab_Bng, Oculto, Formula, Letra, Ord_Calc, Solo_Lect, Cmp_Base, Rel_Def, Nombre, Documentacion, Validacion_Esp, Funcion_Esp, Funcion_Automatica, Link_Book, Link_Vista, DefaultValue, Pag_Index, Totalizable, EntornoVariable, DisplayFormat, ActualizaCheka, FunctionInParameters, FunctionOutParameters)"
    End Class
End Namespace
