-- insert_cum (CLS_CuentaContableDAL.AltaCuentaBySCR): opens, under the major account #cuentamayor# of the
-- chart of accounts (book eCuentaContable), one detail account (level 8) per client or supplier folio of the
-- comma-separated list #idClienteProveedor#, keyed major-folio; a folio that has its account already is skipped.
INSERT INTO eCuentaContable_Enc (CVE_BLOQ, NUM_DOC, CveCtaContable, Descripcion, IdCuentaPadre, NivelSum, TipoCuenta, CategoriaCuenta, sumoDetalle)
SELECT m.CVE_BLOQ, (SELECT ISNULL(MAX(NUM_DOC), 0) FROM eCuentaContable_Enc) + ROW_NUMBER() OVER (ORDER BY f.folio),
       m.CveCtaContable + '-' + f.folio, m.Descripcion + ' ' + f.folio, m.Id, 8, m.TipoCuenta, m.CategoriaCuenta, 'd'
FROM eCuentaContable_Enc m
CROSS JOIN (SELECT LTRIM(RTRIM(value)) AS folio FROM STRING_SPLIT('#idClienteProveedor#', ',') WHERE LTRIM(RTRIM(value)) <> '') f
WHERE m.CveCtaContable = '#cuentamayor#'
  AND NOT EXISTS (SELECT 1 FROM eCuentaContable_Enc e WHERE e.CveCtaContable = m.CveCtaContable + '-' + f.folio)
