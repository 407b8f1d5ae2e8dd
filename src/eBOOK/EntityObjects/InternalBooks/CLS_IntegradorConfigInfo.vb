Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>One integrator configuration (book iIntegradorConfig), as InternalBooks/CLS_IntegradorConfigDAL reads and writes it.</summary>
    Public Class CLS_IntegradorConfigInfo
        ''' <summary>
        ''' A new instance has Id, BookId, ViewId and ScheduleId at 0 and every Boolean False,
        ''' including UsarAgenda and ShowEmailButton.
        ''' </summary>
        Public Property Id As Integer
        Public Property Clave As String = String.Empty
        Public Property Nombre As String = String.Empty
        Public Property Descripcion As String = String.Empty
        Public Property UsarAgenda As Boolean
        Public Property BookId As Integer
        Public Property ViewId As Integer
        Public Property ScheduleId As Integer
        Public Property ShowEmailButton As Boolean
        ''' <summary>
        ''' Each Sys property has a matching No property, such as SysAdd and NoAdd. They are
        ''' independent Booleans, both False by default, and nothing here stops both of a pair from
        ''' being True.
        ''' </summary>
        Public Property SysAdd As Boolean
        Public Property NoAdd As Boolean
        Public Property SysEdit As Boolean
        Public Property NoEdit As Boolean
        Public Property SysDelete As Boolean
        Public Property NoDelete As Boolean
        Public Property SysTracing As Boolean
        Public Property NoTracing As Boolean
        Public Property SysTools As Boolean
        Public Property NoTools As Boolean
        Public Property AutoSummaryTypeNum As Boolean
    End Class
End Namespace
