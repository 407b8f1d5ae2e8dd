-- insert_cum (CLS_CuentaContableDAL.AltaCuentaBySCR): opens, under the major account #cuentamayor# of the
-- chart of accounts (book eCuentaContable), one detail account (level 8) per client or supplier folio of the
-- comma-separated list #idClienteProveedor#, keyed major-folio; a folio that has its account already is skipped.
DECLARE @Folios NVARCHAR(MAX) = '#idClienteProveedor#' + ','
DECLARE @Folio NVARCHAR(50), @Pos INT
WHILE LEN(@Folios) > 0
BEGIN
    SET @Pos = CHARINDEX(',', @Folios)
    SET @Folio = LTRIM(RTRIM(LEFT(@Folios, @Pos - 1)))
    SET @Folios = SUBSTRING(@Folios, @Pos + 1, LEN(@Folios))
    IF @Folio <> '' AND NOT EXISTS (SELECT 1 FROM eCuentaContable_Enc WHERE CveCtaContable = '#cuentamayor#-' + @Folio)
        INSERT INTO eCuentaContable_Enc (CVE_BLOQ, NUM_DOC, CveCtaContable, Descripcion, IdCuentaPadre, NivelSum, TipoCuenta, CategoriaCuenta, sumoDetalle)
        SELECT m.CVE_BLOQ, (SELECT ISNULL(MAX(NUM_DOC), 0) + 1 FROM eCuentaContable_Enc), m.CveCtaContable + '-' + @Folio, m.Descripcion + ' ' + @Folio, m.Id, 8, m.TipoCuenta, m.CategoriaCuenta, 'd'
        FROM eCuentaContable_Enc m WHERE m.CveCtaContable = '#cuentamayor#'
END
