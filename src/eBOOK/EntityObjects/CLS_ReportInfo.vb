Namespace eBOOK.EntityObjects
    ''' <summary>
    ''' One report of BW_REPORTES, as CLS_BaseConf_ReportesDAL and CLS_Conf_ReportesDAL read and write it.
    ''' </summary>
    Public Class CLS_ReportInfo
        ''' <summary>
        ''' Integers start at 0, texts at String.Empty and Booleans at False, except IsActive, which
        ''' starts True.
        ''' </summary>
        Public Property Id As Integer
        Public Property Name As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property ReportType As Integer
        Public Property Configuration As String = String.Empty
        Public Property IsBasic As Boolean
        Public Property SQLStatement As String = String.Empty
        Public Property ReporteX As Boolean
        Public Property BookWorkSpaceId As Integer
        Public Property StoredProcedure As String = String.Empty
        ''' <summary>
        ''' The one Boolean here that starts True, so a new report is active until IsActive is set
        ''' to False.
        ''' </summary>
        Public Property IsActive As Boolean = True
        Public Property IsCommonTemplate As Boolean
        Public Property GenerateXls As Boolean
        Public Property GenerateXml As Boolean
        Public Property IdMailHelp As Integer
        Public Property ActualizarPorChk As Boolean
    End Class
End Namespace
