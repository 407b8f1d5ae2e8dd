Namespace eBOOK.EntityObjects.DefaultBooks
    ''' <summary>The company profile of the book eFact_CompanyInfo as CLS_CompanyDAO reads and writes it.</summary>
    Public Class CLS_CompanyInfo
        ''' <summary>
        ''' Every text starts as String.Empty and Id at 0, so a new profile reads as blank fields
        ''' instead of Nothing.
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>
        ''' The address parts sit flat on this class, whereas CLS_CompaniaInfo, for the same book,
        ''' nests them in DomicilioFical.
        ''' </summary>
        Public Property Calle As String = String.Empty
        Public Property CodigoPostal As String = String.Empty
        Public Property Colonia As String = String.Empty
        Public Property Correo As String = String.Empty
        Public Property Estado As String = String.Empty
        Public Property Fax As String = String.Empty
        Public Property Localidad As String = String.Empty
        Public Property Municipio As String = String.Empty
        Public Property NoExterior As String = String.Empty
        Public Property NoInterior As String = String.Empty
        Public Property NombreComercial As String = String.Empty
        Public Property Pais As String = String.Empty
        Public Property RazonSocial As String = String.Empty
        Public Property Referencia As String = String.Empty
        Public Property RFC As String = String.Empty
        Public Property Telefono1 As String = String.Empty
        Public Property Telefono2 As String = String.Empty
        Public Property Web As String = String.Empty
    End Class
End Namespace
