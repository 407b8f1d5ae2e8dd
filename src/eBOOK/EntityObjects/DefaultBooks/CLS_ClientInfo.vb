Namespace eBOOK.EntityObjects.DefaultBooks
    ''' <summary>
    ''' One client (book eClient, DataLayer.DefaultBooks.CLS_ClientDAL) or one worker (book
    ''' eTrabajador, CLS_TrabajadorDAL), as those classes read and write it.
    ''' </summary>
    Public Class CLS_ClientInfo
        ''' <summary>Kind of taxpayer the RFC belongs to.</summary>
        Public Enum eRFCType
            ''' <summary>
            ''' Moral is 0, the default of RFCType, so a new client counts as Moral until RFCType is
            ''' set; Fisica takes 1 by implicit numbering.
            ''' </summary>
            Moral = 0
            Fisica
        End Enum

        Public Property Id As Integer
        Public Property Calle As String = String.Empty
        Public Property Clave As String = String.Empty
        Public Property CodigoPostal As String = String.Empty
        Public Property Colonia As String = String.Empty
        Public Property CoreBusinessId As Integer
        Public Property Email As String = String.Empty
        ''' <summary>
        ''' Estado holds text while IdEstado holds a number, as do Pais and IdPais; the class sets
        ''' neither from the other.
        ''' </summary>
        Public Property Estado As String = String.Empty
        Public Property ExecutiveId As Integer
        Public Property EmpresaPadre As Integer
        Public Property IdEstado As Integer
        ''' <summary>
        ''' False on a new instance, so a client built in code is inactive until IsActive is set.
        ''' </summary>
        Public Property IsActive As Boolean
        Public Property Localidad As String = String.Empty
        Public Property MarketSegmentId As Integer
        Public Property Municipio As String = String.Empty
        Public Property NoExterior As String = String.Empty
        Public Property NoInterior As String = String.Empty
        Public Property NombreComercial As String = String.Empty
        Public Property Pais As String = String.Empty
        Public Property RazonSocial As String = String.Empty
        Public Property Referencia As String = String.Empty
        Public Property RFC As String = String.Empty
        ''' <summary>
        ''' Set on its own and not derived from the text in RFC.
        ''' </summary>
        Public Property RFCType As eRFCType
        Public Property StatusId As Integer
        Public Property Web As String = String.Empty
        Public Property Observaciones As String = String.Empty
        Public Property DiasCredito As Integer
        Public Property Telefono As String = String.Empty
        Public Property Fax As String = String.Empty
        Public Property IdPais As Integer
        Public Property Telefono2 As String = String.Empty
        Public Property ControlInterno As String = String.Empty
        Public Property DescDepartamento As String = String.Empty
        Public Property Departamento As String = String.Empty
        Public Property DescCtaContable As String = String.Empty
        ''' <summary>
        ''' ClaveCliente and ClaveProveedor are separate keys, each starting as String.Empty, since
        ''' one record serves both clients and workers.
        ''' </summary>
        Public Property ClaveCliente As String = String.Empty
        Public Property ClaveProveedor As String = String.Empty
        Public Property CveCtaContable As String = String.Empty
        Public Property cxpFormaPago As String = String.Empty
        Public Property CtaDestSAT As String = String.Empty
        Public Property BancoDestNalSAT As String = String.Empty
        Public Property BancoDestExtranjeroSAT As String = String.Empty
        Public Property NumCtaPago As String = String.Empty
        ''' <summary>
        ''' An Integer here, while CLS_ProductInfo holds a property of the same name as a Boolean.
        ''' </summary>
        Public Property ValidaCtaContable As Integer
        Public Property Grupo As String = String.Empty
        Public Property CveFlujoPagosClientes As String = String.Empty
        Public Property CveFlujoPagosProv As String = String.Empty
        ''' <summary>
        ''' A String here, while CLS_GeneralConfigInfo holds a property of the same name as a
        ''' Boolean.
        ''' </summary>
        Public Property ValInterna As String = String.Empty
    End Class
End Namespace
