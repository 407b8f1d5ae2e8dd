Namespace ABCP.EntityObjects
    ''' <summary>
    ''' One internal message (Consfnd_message) or agenda flag, as ABCP.DataLayer.CLS_Message reads and
    ''' writes it. MessageType and Status are stored as 0/1 (the order of their members).
    ''' </summary>
    Public Class CLS_MessageInfo
        ''' <summary>
        ''' The numbers are what gets stored, so a new member needs a new value rather than shifting
        ''' these.
        ''' </summary>
        Public Enum eMessageType As Integer
            Personal = 0
            Notification = 1
        End Enum

        ''' <summary>
        ''' Same storage rule: stored 0 reads back as Unread, 1 as Readed.
        ''' </summary>
        Public Enum eStatus As Integer
            Unread = 0
            Readed = 1
        End Enum

        Public Property Id As Integer
        Public Property MessageType As eMessageType
        Public Property Status As eStatus
        Public Property DestinationId As Integer
        Public Property SenderId As Integer
        ''' <summary>
        ''' Text members start empty, so a new instance never holds Nothing in them.
        ''' </summary>
        Public Property SenderName As String = String.Empty
        Public Property CreationDate As Date
        Public Property CreationHour As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property NeedReadConfirmation As Boolean
        ''' <summary>
        ''' The dates are Date values, while InitialHour keeps the time of day apart as text.
        ''' </summary>
        Public Property InitialDate As Date
        Public Property FinalDate As Date
        ''' <summary>Time of day as text, HH:mm:ss.</summary>
        Public Property InitialHour As String = String.Empty
        Public Property Asunto As String = String.Empty
        Public Property Ubicacion As String = String.Empty
        Public Property ScheduleCode As String = String.Empty
        Public Property ActivityId As Integer
        Public Property HTMLField As String = String.Empty
        ''' <summary>
        ''' Zero, the default, is what an instance carries until a confirmation id is set.
        ''' </summary>
        Public Property IdConfirmationMessage As Integer
        Public Property DestinoMails As String = String.Empty
        ''' <summary>
        ''' The three ids pair by number with Ayuda1 to Ayuda3 below.
        ''' </summary>
        Public Property IdHelp1 As Integer
        Public Property IdHelp2 As Integer
        Public Property IdHelp3 As Integer
        Public Property Ayuda1 As String = String.Empty
        Public Property Ayuda2 As String = String.Empty
        Public Property Ayuda3 As String = String.Empty
    End Class
End Namespace
