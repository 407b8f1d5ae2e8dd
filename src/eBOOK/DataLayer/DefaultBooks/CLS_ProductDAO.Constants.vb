Namespace eBOOK.DataLayer.DefaultBooks
    Partial Public Class CLS_ProductDAO
        ' Columns of the eProduct book's header table.
        Public Const ID As String = "ID"
        ''' <summary>
        ''' These constants are only column names; Functions wraps each in brackets as written, so a
        ''' value must match the table's column exactly apart from what the collation ignores.
        ''' </summary>
        Public Const CATEGORY_ID As String = "CATEGORY_ID"
        Public Const CODE As String = "CODE"
        Public Const DESCRIPTION As String = "DESCRIPTION"
        Public Const TAX As String = "TAX"
        Public Const NAME As String = "NAME"
        Public Const PRICE As String = "PRICE"
        Public Const CURRENCY_ID As String = "CURRENCY_ID"
        Public Const BAR_CODE As String = "BAR_CODE"
        Public Const MEASURE_UNIT As String = "MEASURE_UNIT"
        Public Const ACCOUNT_NUMBER As String = "ACCOUNT_NUMBER"
        Public Const FACTOR_CONVERSION As String = "FACTOR_CONVERSION"
        Public Const CLAVE_INGREDIENTE As String = "CLAVE_INGREDIENTE"
        ''' <summary>
        ''' Nothing here ties PRECIO_MIN, PRECIO_MAX and PRICE together; any rule such as minimum
        ''' not above maximum lives in the code that writes them.
        ''' </summary>
        Public Const PRECIO_MIN As String = "PRECIO_MIN"
        Public Const PRECIO_MAX As String = "PRECIO_MAX"
        Public Const IEPS_PROD As String = "IEPS_PROD"
        ''' <summary>
        ''' AfectaExist is the one mixed-case name in this list; keep its spelling as the table has
        ''' it.
        ''' </summary>
        Public Const AfectaExist As String = "AfectaExist"
        Public Const CLAVE_PROD_SERV As String = "CLAVE_PROD_SERV"
        Public Const CLAVE_UNIDAD As String = "CLAVE_UNIDAD"
        Public Const DESCUENTO As String = "DESCUENTO"
        Public Const VALIDA_CTA_CONTABLE As String = "VALIDA_CTA_CONTABLE"
        ''' <summary>
        ''' PROVEEDOR and NAME_PROVEEDOR are separate columns, and this class does nothing to keep
        ''' them in step.
        ''' </summary>
        Public Const PROVEEDOR As String = "PROVEEDOR"
        Public Const NAME_PROVEEDOR As String = "NAME_PROVEEDOR"
    End Class
End Namespace
