Namespace eBOOK.EntityObjects.InternalBooks
    ''' <summary>
    ''' An appointment of a schedule (book Agenda_Sistema or the book of its CLS_ScheduleConfigInfo), as InternalBooks.CLS_ScheduleAppointment reads and writes it. A new instance's values mean "no filter" to FindBy.
    ''' </summary>
    Public Class CLS_ScheduleAppointmentInfo
        ''' <summary>State of an appointment (ESTADO).</summary>
        Public Enum eStatus
            ''' <summary>
            ''' Each member has an explicit number, so reordering the names would not change the
            ''' stored ESTADO values.
            ''' </summary>
            Pendiente = 0
            EnProceso = 1
            Terminado = 2
            Cancelado = 3
        End Enum

        ''' <summary>
        ''' Id is a Long, unlike the Integer ids of the other entities, and a new instance has it at
        ''' 0.
        ''' </summary>
        Public Property Id As Long
        Public Property ScheduleConfigCode As String = String.Empty
        Public Property ActivityTypeName As String = String.Empty
        Public Property SubActivityTypeName As String = String.Empty
        Public Property AssignedUser As String = String.Empty
        Public Property Supervisor As String = String.Empty
        Public Property Supervisor2 As String = String.Empty
        Public Property AsignadoPor As String = String.Empty
        Public Property Comment As String = String.Empty
        Public Property Help1 As String = String.Empty
        Public Property Help2 As String = String.Empty
        Public Property Help3 As String = String.Empty
        Public Property HelpId1 As Integer
        Public Property HelpId2 As Integer
        Public Property HelpId3 As Integer
        Public Property HighPriority As String = String.Empty
        ''' <summary>
        ''' Every Date here starts at Date.MinValue, the value a new instance carries for a date
        ''' that was never assigned.
        ''' </summary>
        Public Property CreationDate As Date
        Public Property CancelationDate As Date
        Public Property EndDate As Date
        Public Property EstimatedDate As Date
        Public Property ModificationDate As Date
        Public Property OriginalDate As Date
        Public Property ReprogDate As Date
        Public Property StartDate As Date
        ''' <summary>
        ''' StartHour and StartMinute are strings, not numbers, and start empty, so they must be
        ''' converted before any time arithmetic with StartDate.
        ''' </summary>
        Public Property StartHour As String = String.Empty
        Public Property StartMinute As String = String.Empty
        ''' <summary>
        ''' StatusId defaults to Pendiente because that member is 0, so a fresh instance looks the
        ''' same as one explicitly set to pending.
        ''' </summary>
        Public Property StatusId As eStatus
        Public Property Resultado As String = String.Empty
        Public Property Meta As String = String.Empty
        Public Property Enterado As String = String.Empty
        Public Property Notify As Boolean
        Public Property AllDay As Boolean
        Public Property Location As String = String.Empty
        ''' <summary>
        ''' PercentComplete has no range check here, so values outside 0 to 100 are kept as given.
        ''' </summary>
        Public Property PercentComplete As Integer
        Public Property ReminderInfo As String = String.Empty
        Public Property Type As Integer
    End Class
End Namespace
