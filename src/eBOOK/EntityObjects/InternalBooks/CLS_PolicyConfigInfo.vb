Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' A posting (capture) configuration (book dbCONF_CAPTURAS), as InternalBooks.CLS_PolicyDAL reads and writes it.
    ''' </summary>
    Public Class CLS_PolicyConfigInfo
        ''' <summary>Status of a configuration, written by name (Estatus).</summary>
        Public Enum eStatus
            Inactivo
            Activo
        End Enum

        Public Property Id As Integer
        Public Property Code As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property ActualFolio As Long
        Public Property BookId As Integer
        Public Property Status As eStatus
        Public Property TemplateId As Integer
        Public Property AccountingSystemId As Integer
    End Class
End Namespace
