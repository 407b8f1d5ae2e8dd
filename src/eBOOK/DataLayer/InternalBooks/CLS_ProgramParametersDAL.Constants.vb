Namespace eBook.DataLayer.InternalBooks
    ''' <summary>Queries on the header table of the book ProgramParameters ({0} is the table).</summary>
    Partial Public Class CLS_ProgramParametersDAL

        Public NotInheritable Class PROCNASATransactions
            ''' <summary>The parameter with ID {1}.</summary>
            Public Const ConsultarCabeceras As String = "SELECT * FROM {0} WHERE ID = {1}"
            ''' <summary>The parameter named '{1}' of procedure {2}.</summary>
            Public Const ConsultarCabecerasCampoString As String = "SELECT * FROM {0} WHERE NAME = '{1}' AND PROCEDUREID = {2}"
            ''' <summary>Every parameter.</summary>
            Public Const ConsultarTodasCabeceras As String = "SELECT * FROM {0} ORDER BY PROCEDUREID, ID"
            ''' <summary>The parameters of procedure {1}.</summary>
            Public Const ConsultarAventajadoParaTablaCabeceras As String = "SELECT * FROM {0} WHERE PROCEDUREID = {1} ORDER BY ID"
            ''' <summary>Deletes the parameter with ID {1}; gives the number of rows deleted.</summary>
            Public Const EliminarCabecera As String = "DELETE FROM {0} WHERE ID = {1}; SELECT @@ROWCOUNT"
            ''' <summary>The help list of the parameters.</summary>
            Public Const ConsultarTablaSimple As String = "SELECT ID, NAME, DESCRIPTION FROM {0} ORDER BY ID"
        End Class

    End Class
End Namespace
