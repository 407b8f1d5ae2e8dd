Namespace eBOOK.DataLayer.InternalBooks
    Partial Public Class CLS_AccountingSystemDAL

        ''' <summary>Columns of the eAccountingSystem book; Id is the book's document number.</summary>
        Public NotInheritable Class CMD_AccountingSystem
            ''' <summary>
            ''' The value, not the constant's name, is the column name. The Sentencias queries below
            ''' write Id and Clave into their SQL as literals, so renaming either column means
            ''' changing those SQL texts as well as these constants.
            ''' </summary>
            Public Const Id As String = "Id"
            Public Const Clave As String = "Clave"
            Public Const NombreEnSistema As String = "NombreEnSistema"
            Public Const Descripcion As String = "Descripcion"
            ''' <summary>
            ''' From here through IdBalanceGeneral, each value spells its constant's name exactly. A
            ''' renamed column needs both the constant and its text changed, and a new column in the
            ''' book needs a new entry here.
            ''' </summary>
            Public Const IdBookPolizas As String = "IdBookPolizas"
            Public Const IdBookSaldos As String = "IdBookSaldos"
            Public Const IdBookPresupuestos As String = "IdBookPresupuestos"
            Public Const IdCapturaContable As String = "IdCapturaContable"
            Public Const IdCatalogoCuentas As String = "IdCatalogoCuentas"
            Public Const IdCatalogoDeptos As String = "IdCatalogoDeptos"
            Public Const IdBalanzaComprobacion As String = "IdBalanzaComprobacion"
            Public Const IdPolizasPorFecha As String = "IdPolizasPorFecha"
            Public Const IdPolizasXFechaResumen As String = "IdPolizasXFechaResumen"
            Public Const IdAuxiliarMensual As String = "IdAuxiliarMensual"
            Public Const IdAuxiliarAnual As String = "IdAuxiliarAnual"
            Public Const IdRelacionCtaDepto As String = "IdRelacionCtaDepto"
            Public Const IdBalanzaComprobacionAnual As String = "IdBalanzaComprobacionAnual"
            Public Const IdAuxiliarMensualDepto As String = "IdAuxiliarMensualDepto"
            Public Const IdNivelAuxiliarMensualDeptoContable As String = "IdNivelAuxiliarMensualDeptoContable"
            Public Const IdAuxiliarAnualDepto As String = "IdAuxiliarAnualDepto"
            Public Const IdNivelAuxiliarAnualDeptoContable As String = "IdNivelAuxiliarAnualDeptoContable"
            Public Const IdPolizasXFechaResumenDepto As String = "IdPolizasXFechaResumenDepto"
            Public Const IdEstadoResultados As String = "IdEstadoResultados"
            Public Const IdEstadoResultadosxDepto As String = "IdEstadoResultadosxDepto"
            Public Const IdBalanceGeneral As String = "IdBalanceGeneral"
            ''' <summary>
            ''' EsEmpresaConsolidadora and lBloquearEditarPolizas keep their exact spelling and
            ''' case, including the lowercase l prefix, because the string is the stored column
            ''' name.
            ''' </summary>
            Public Const EsEmpresaConsolidadora As String = "EsEmpresaConsolidadora"
            Public Const lBloquearEditarPolizas As String = "lBloquearEditarPolizas"
        End Class

        ''' <summary>SQL of the class: {0} is the book's header table.</summary>
        Public NotInheritable Class Sentencias
            ''' <summary>{1} the setting's id.</summary>
            Public Const [SELECT] As String = "SELECT * FROM {0} WHERE Id = {1}"
            ''' <summary>{1} the code, its quotes already doubled.</summary>
            Public Const SELECT_BY_CODE As String = "SELECT * FROM {0} WHERE Clave = '{1}'"
            ''' <summary>
            ''' SELECT_ALL is the only query here without a {1} placeholder. String.Format ignores
            ''' extra arguments, so String.Format(SELECT_ALL, "T") gives "SELECT * FROM T ORDER BY
            ''' Id", which returns every row in ascending document-number order.
            ''' </summary>
            Public Const SELECT_ALL As String = "SELECT * FROM {0} ORDER BY Id"
            ''' <summary>{1} the setting's id; gives the number of rows deleted.</summary>
            Public Const DELETE As String = "DELETE FROM {0} WHERE Id = {1}; SELECT @@ROWCOUNT"
            ''' <summary>{1} the code, its quotes already doubled; gives the stored code that matches it.</summary>
            Public Const VERIFY_CODE_SELECT As String = "SELECT TOP 1 Clave FROM {0} WHERE UPPER(Clave) = UPPER('{1}')"
        End Class

    End Class
End Namespace
