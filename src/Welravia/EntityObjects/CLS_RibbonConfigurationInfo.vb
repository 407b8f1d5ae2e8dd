Namespace Welravia.EntityObjects
    ''' <summary>
    ''' One node of the ribbon (DataRibbonItem: a page, a group or an item), as
    ''' Welravia.DataLayer.CLS_RibbonConfiguration reads and writes it.
    ''' </summary>
    Public Class CLS_RibbonConfigurationInfo
        Public Property Id As Integer
        Public Property ParentId As Integer
        Public Property Descripcion As String
        Public Property MenuOptionId As Integer
        Public Property Order As Integer
        Public Property ItemType As Integer
        Public Property ProgramCode As String
    End Class
End Namespace
