Namespace eBOOK.EntityObjects.Facturak
    ''' <summary>
    ''' The general invoicing (CFDI) settings: the one row of the book eFact_GralConfig, as
    ''' eBook.DataLayer.Facturak.CLS_GeneralConfigDAL.GetGeneralConfiguracion fills it. A property the
    ''' stored row leaves null keeps the value it has here.
    ''' </summary>
    Public Class CLS_GeneralConfigInfo

        ''' <summary>Version of the vouchers issued; the stored number is the member's value.</summary>
        Public Enum eCFDVersion
            CFDI40 = 40
        End Enum

        ''' <summary>
        ''' How a voucher is identified at the service provider; the stored number is the member's value.
        ''' UUID is not the type's default, so the seed of GetGeneralConfiguracion() tells.
        ''' </summary>
        Public Enum ePSECFDI
            UUID = 1
        End Enum

        Public Property Id As Integer
        Public Property CFDVersion As eCFDVersion
        Public Property MostrarFhaGenerarCFD As Boolean
        Public Property FechaContabilizacion As Boolean
        Public Property ModoAgenciasAuto As Boolean
        Public Property PSECFDI As ePSECFDI
        Public Property CFDIEnProduccion As Boolean
        Public Property UserName As String = String.Empty
        Public Property Password As String = String.Empty
        Public Property ImportedDirectory As String = String.Empty
        Public Property ImportInputDirectory As String = String.Empty
        Public Property OldDaysAllowedForImport As Integer
        Public Property AllowImportUnauthorized As Boolean
        Public Property ImportCFDIdentity As Boolean
        Public Property SendCFDIToMinetra As Boolean
        Public Property ImportProcessPrefacturas As Boolean
        ''' <summary>Only a stored 0 turns it off.</summary>
        Public Property ValidateforWebService As Boolean = True
        Public Property NoDecimalesCFD As Integer
        Public Property RegimenFiscal As String = String.Empty
        ''' <summary>Only a stored 0 turns it off.</summary>
        Public Property ValidateXMLforWebService As Boolean = True
        Public Property CxCContabilizaAutomatica As Boolean
        Public Property HideExchangeRateXML As Boolean
        Public Property IdIntegrador As String = String.Empty
        Public Property Konesh_token As String = String.Empty
        Public Property Konesh_cuenta As String = String.Empty
        Public Property Konesh_usuario As String = String.Empty
        Public Property Konesh_password As String = String.Empty
        Public Property IdVistaFacturasFijas As Integer
        Public Property IdGuardataProject As Integer
        Public Property IsAutomaticSending2Guardata As Boolean
        Public Property IsDigitalizadorFacturak As Boolean
        Public Property IsDigitalizadorValidaNET As Boolean
        Public Property ImportProcessSortBy As Integer
        Public Property SavePDFInDB As Boolean
        Public Property FieldsOperation As String = String.Empty
        Public Property IsPDFRequired As Boolean
        Public Property FormatOutputName As String = String.Empty
        Public Property IsAutoSendAcuse As Boolean
        Public Property SeEnviaAlGenerar As Boolean
        Public Property SeImprimeAlGenerar As Boolean
        Public Property CierreDiarioActivo As Boolean
        Public Property IdProjectHistorial As Integer
        Public Property ConservaNombreOriginal As Boolean
        Public Property SeEnviaCC As Boolean
        Public Property ValInterna As Boolean
        Public Property ValidarSoloEnSAT As Boolean
        Public Property IdSINFProject As Integer
        Public Property CuentaPagoDefault As String = String.Empty
        Public Property ValListas As Boolean
        Public Property FeedBackProcess As Boolean
        ''' <summary>Series (SerieId of tbSerie) of the credit notes for advances.</summary>
        Public Property SerieNCAnticipo As Integer
        Public Property AppendTaxAlways As Boolean
        Public Property GenericPDF As Boolean
        Public Property idCxCProcesoDeContabilizacion As Integer
        ''' <summary>Default payment series (SerieId of tbSerie, 200 to 299).</summary>
        Public Property SeriePAGDefault As Integer
        Public Property TipoPagoClientes As String = String.Empty
        Public Property CorreosPago As String = String.Empty
        Public Property PSECFDIconsultas As ePSECFDI
        Public Property CuentasPropinas As String = String.Empty
    End Class
End Namespace
