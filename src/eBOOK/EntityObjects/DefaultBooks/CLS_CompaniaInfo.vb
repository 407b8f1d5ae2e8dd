Namespace eBOOK.EntityObjects.DefaultBooks
    ''' <summary>The company's fiscal profile of the book eFact_CompanyInfo as CLS_CompaniaDAO reads and writes it.</summary>
    Public Class CLS_CompaniaInfo
        Public Property Id As Integer
        Public Property Rfc As String = String.Empty
        Public Property RazonSocial As String = String.Empty
        Public Property Telefono As String = String.Empty
        ''' <summary>The fiscal address (the name is the callers').</summary>
        Public Property DomicilioFical As New CLS_DomicilioInfo
    End Class

    ''' <summary>An address (CLS_CompaniaInfo.DomicilioFical).</summary>
    Public Class CLS_DomicilioInfo
        Public Property Calle As String = String.Empty
        Public Property noExterior As String = String.Empty
        Public Property noInterior As String = String.Empty
        Public Property Colonia As String = String.Empty
        Public Property Localidad As String = String.Empty
        Public Property Municipio As String = String.Empty
        Public Property Estado As String = String.Empty
        Public Property Pais As String = String.Empty
        Public Property CodigoPostal As String = String.Empty
        Public Property Referencia As String = String.Empty
    End Class
End Namespace
