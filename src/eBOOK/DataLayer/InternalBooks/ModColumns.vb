Namespace eBOOK.DataLayer.InternalBooks
    ''' <summary>Column names of the signature books (CLS_FirmasPorLoteDAL: batch header and its documents).</summary>
    Public Module ModColumns
        ''' <summary>
        ''' Header and document columns share one flat module, so a constant here cannot be declared
        ''' a second time for the other book. The string value, spelled and cased as here, is the
        ''' column name.
        ''' </summary>
        Public Const COL_Id As String = "Id"
        Public Const COL_Folio As String = "Folio"
        Public Const COL_ClaveLote As String = "ClaveLote"
        Public Const COL_DescripcionLote As String = "DescripcionLote"
        Public Const COL_FechaFirmado As String = "FechaFirmado"
        Public Const COL_CicloFirmaId As String = "CicloFirmaId"
        Public Const COL_Paso As String = "Paso"
        Public Const COL_IdLote As String = "IdLote"
        Public Const COL_IdDocumento As String = "IdDocumento"
        Public Const COL_Devuelto As String = "Devuelto"
    End Module
End Namespace
