Imports LORVAVEX.PROCNASA.GLOBAL
Namespace eBOOK.DataLayer.DefaultBooks
Public Class CLS_BankDAL

#Region "CONSTANTS"

    Public Const BookName As String = "eBank" 'Nombre del Libro Principal

#End Region

    ''' <summary>
    ''' ConnectionString is copied from CONFIG only when CONFIG exists and has a non-empty
    ''' SystemConnectionString. Otherwise it stays Nothing.
    ''' </summary>
    Public Sub New()
        If (CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(CONFIG.SystemConnectionString)) Then
            Me.ConnectionString = CONFIG.SystemConnectionString
        End If
    End Sub

#Region "PROPERTIES"

    Public Property ConnectionString As String

#End Region

End Class
End Namespace
