Namespace Front.EntityObjects
    ''' <summary>
    ''' Front's settings row (book iFrontGeneralConfig): the ids of the books the reports, CRM and
    ''' DefaultBooks read, as Front.DataLayer.CLS_GeneralConfigDAL reads and writes it.
    ''' </summary>
    Public Class CLS_GeneralConfigInfo
        Public Property Id As Integer
        Public Property Db_CapctBookId As Integer
        Public Property Db_DatosBookId As Integer
        Public Property Tab_EstBookId As Integer
        Public Property Tabcia73BookId As Integer
        Public Property Tab_htBookId As Integer
        Public Property Tab_tcBookId As Integer
        Public Property TabConfBookId As Integer
        Public Property FR240010BookId As Integer
    End Class
End Namespace
