Namespace eBOOK.EntityObjects
    ''' <summary>
    ''' One attached file of the FileAttach table (eBOOK.DataLayer.CLS_FileAttach): the file and the
    ''' program section and record (ProgramSec, IdSec) it belongs to. A new instance's values mean
    ''' "no filter" to FindBy.
    ''' </summary>
    Public Class CLS_FileAttachInfo
        Public Property Id As Integer
        Public Property FileName As String = String.Empty
        ''' <summary>Size in bytes (Insert and Update store FileData's length).</summary>
        Public Property FileSize As Integer
        Public Property FileData As Byte()
        Public Property ContentType As String = String.Empty
        Public Property ProgramSec As String = String.Empty
        Public Property IdSec As Integer
        Public Property AttachDate As Date
    End Class
End Namespace
