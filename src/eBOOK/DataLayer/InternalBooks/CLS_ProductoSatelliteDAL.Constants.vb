Namespace eBOOK.DataLayer.InternalBooks
    ''' <summary>Tables of the central (DbMinetra) database that the satellite products write.</summary>
    Partial Public Class CLS_ProductoSatelliteDAL

        Public NotInheritable Class BookBitacora
            ''' <summary>The audit log of the central database.</summary>
            Public Const Bitacora As String = "Bitacora"
        End Class

    End Class
End Namespace
