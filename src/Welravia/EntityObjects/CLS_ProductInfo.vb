Namespace Welravia.EntityObjects
    ''' <summary>
    ''' The Welravia product version row (welravia_version), as Welravia.DataLayer.CLS_ProductInfo
    ''' reads and writes it.
    ''' </summary>
    Public Class CLS_ProductInfo
        Public Property Id As Long
        Public Property WelraviaVersion As String = String.Empty
    End Class
End Namespace
