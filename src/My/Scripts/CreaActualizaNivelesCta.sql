-- Procedure actualiza_niveles_ctacont (CLS_CuentaContableDAL.CreateActualizaNivelesCuenta): recomputes the
-- levels of the chart of accounts (book eCuentaContable). An account without a parent (IdCuentaPadre) is on
-- level 1; an account is one level below its parent (each pass takes the accounts whose parent is on the level above). NivelN/TextoNivelN receive the key and description of
-- the account's ancestor on level N (its own on its level), and sumoDetalle is 's' for an account with
-- subaccounts, 'd' for the others.
CREATE PROCEDURE actualiza_niveles_ctacont
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Nivel INT
    UPDATE eCuentaContable_Enc SET Nivel1 = NULL, Nivel2 = NULL, Nivel3 = NULL, Nivel4 = NULL, Nivel5 = NULL, Nivel6 = NULL, Nivel7 = NULL, Nivel8 = NULL, TextoNivel1 = NULL, TextoNivel2 = NULL, TextoNivel3 = NULL, TextoNivel4 = NULL, TextoNivel5 = NULL, TextoNivel6 = NULL, TextoNivel7 = NULL, TextoNivel8 = NULL
    UPDATE eCuentaContable_Enc SET Nivel1 = CveCtaContable, TextoNivel1 = Descripcion WHERE ISNULL(IdCuentaPadre, 0) = 0
    SET @Nivel = 2
    WHILE @Nivel <= 8
    BEGIN
        UPDATE c SET
        Nivel1 = CASE WHEN @Nivel = 1 THEN c.CveCtaContable ELSE p.Nivel1 END,
        Nivel2 = CASE WHEN @Nivel = 2 THEN c.CveCtaContable ELSE p.Nivel2 END,
        Nivel3 = CASE WHEN @Nivel = 3 THEN c.CveCtaContable ELSE p.Nivel3 END,
        Nivel4 = CASE WHEN @Nivel = 4 THEN c.CveCtaContable ELSE p.Nivel4 END,
        Nivel5 = CASE WHEN @Nivel = 5 THEN c.CveCtaContable ELSE p.Nivel5 END,
        Nivel6 = CASE WHEN @Nivel = 6 THEN c.CveCtaContable ELSE p.Nivel6 END,
        Nivel7 = CASE WHEN @Nivel = 7 THEN c.CveCtaContable ELSE p.Nivel7 END,
        Nivel8 = CASE WHEN @Nivel = 8 THEN c.CveCtaContable ELSE p.Nivel8 END,
        TextoNivel1 = CASE WHEN @Nivel = 1 THEN c.Descripcion ELSE p.TextoNivel1 END,
        TextoNivel2 = CASE WHEN @Nivel = 2 THEN c.Descripcion ELSE p.TextoNivel2 END,
        TextoNivel3 = CASE WHEN @Nivel = 3 THEN c.Descripcion ELSE p.TextoNivel3 END,
        TextoNivel4 = CASE WHEN @Nivel = 4 THEN c.Descripcion ELSE p.TextoNivel4 END,
        TextoNivel5 = CASE WHEN @Nivel = 5 THEN c.Descripcion ELSE p.TextoNivel5 END,
        TextoNivel6 = CASE WHEN @Nivel = 6 THEN c.Descripcion ELSE p.TextoNivel6 END,
        TextoNivel7 = CASE WHEN @Nivel = 7 THEN c.Descripcion ELSE p.TextoNivel7 END,
        TextoNivel8 = CASE WHEN @Nivel = 8 THEN c.Descripcion ELSE p.TextoNivel8 END
        FROM eCuentaContable_Enc c INNER JOIN eCuentaContable_Enc p ON p.Id = c.IdCuentaPadre
        WHERE c.Nivel1 IS NULL AND p.CveCtaContable = CASE @Nivel WHEN 2 THEN p.Nivel1 WHEN 3 THEN p.Nivel2 WHEN 4 THEN p.Nivel3 WHEN 5 THEN p.Nivel4 WHEN 6 THEN p.Nivel5 WHEN 7 THEN p.Nivel6 WHEN 8 THEN p.Nivel7 END
        SET @Nivel = @Nivel + 1
    END
    UPDATE eCuentaContable_Enc SET sumoDetalle = CASE WHEN EXISTS (SELECT 1 FROM eCuentaContable_Enc h WHERE h.IdCuentaPadre = eCuentaContable_Enc.Id) THEN 's' ELSE 'd' END
END
