Namespace Welravia.EntityObjects
    ''' <summary>
    ''' The Welravia client configuration ([Configuration] row), as Welravia.DataLayer.CLS_CONFIG99
    ''' reads and writes it.
    ''' </summary>
    Public Class CLS_WelraviaConfigurationInfo
        ''' <summary>
        ''' Text properties start as String.Empty, Integer ones at 0 and Boolean ones at False, so a
        ''' configuration that was never filled reports port 0 for both SmtpPort and ProxyPort.
        ''' </summary>
        Public Property Id As Integer
        Public Property ClientName As String = String.Empty
        Public Property ClientAddress As String = String.Empty
        Public Property RazonSocial As String = String.Empty
        Public Property ImageName As String = String.Empty
        ''' <summary>
        ''' Image has no initializer and is Nothing until set, unlike the text fields; test it for
        ''' Nothing before reading its length.
        ''' </summary>
        Public Property Image As Byte()
        Public Property SmtpServer As String = String.Empty
        Public Property SmtpPort As Integer
        Public Property SmtpLogin As String = String.Empty
        Public Property SmtpPass As String = String.Empty
        Public Property SmtpSSL As Boolean
        Public Property AdministratorEmail As String = String.Empty
        Public Property BackupNotification As Boolean
        Public Property BackupNotificationDays As Integer
        Public Property BackupDirectory As String = String.Empty
        ''' <summary>
        ''' BackupNotificationDays and BackupFrecuency are bare integers; this class sets no range
        ''' or unit on them, so any check belongs to the code that reads or writes them.
        ''' </summary>
        Public Property BackupFrecuency As Integer
        Public Property LogoFileName As String = String.Empty
        ''' <summary>
        ''' LogoFileData, like Image, is a byte array that stays Nothing until set; LogoFileName
        ''' beside it defaults to String.Empty, so an empty name does not prove the data is absent.
        ''' </summary>
        Public Property LogoFileData As Byte()
        Public Property IsProxy As Boolean
        Public Property ProxyServer As String = String.Empty
        Public Property ProxyPort As Integer
        Public Property ProxyDomain As String = String.Empty
        Public Property ProxyLogin As String = String.Empty
        Public Property ProxyPass As String = String.Empty
        Public Property OptionTypeId As Integer
        Public Property IsTraining As Boolean
        Public Property LastProductionProjectId As Integer
        Public Property UserName As String = String.Empty
    End Class
End Namespace
