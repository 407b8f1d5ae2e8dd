-- Creates SP_CONSULTA_AYUDA (CLS_IDRELACIONAL.GUARDAR_): records in CAT_AYUDACAPTURA the help links
-- of document @NUM_DOC of book @CVE_OPCION. Each header field of the book's template bound to a help
-- table (DOC_GRL/DOC_NUM.Tab_Bng = TAB_EST_DESC.ID) whose value is a key of that help table gives one
-- row: the field (Campo) of the document (Num_Doc, its row Enc_Det, section TipoSec) and the help
-- row it names (Enc_DetAyuda, Dato its NUM_DOC). The document's earlier links are replaced.
IF OBJECT_ID('SP_CONSULTA_AYUDA') IS NOT NULL DROP PROCEDURE SP_CONSULTA_AYUDA
GO
CREATE PROCEDURE SP_CONSULTA_AYUDA @CVE_OPCION int, @NUM_DOC int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Tabla nvarchar(128), @Campo nvarchar(128), @TablaAyuda nvarchar(128), @CampoAyuda nvarchar(128), @Sql nvarchar(max)
    SELECT @Tabla = NOMBRE_ALT FROM p_Bloques WHERE Cve_bloq = @CVE_OPCION
    DELETE FROM CAT_AYUDACAPTURA WHERE Cve_Bloq = @CVE_OPCION AND Num_Doc = @NUM_DOC
    DECLARE Campos CURSOR FOR
        SELECT f.Nom_Col, h.TAB_EST_NOME_TAB, h.TAB_EST_COL_1_CHAV
        FROM (SELECT g.Nom_Col, g.Tab_Bng FROM DOC_GRL g JOIN CONF_BLOQ b ON g.Cve_Doc = b.TemplateId WHERE b.ID_BLOQ = @CVE_OPCION AND g.Tipo_Sec = 'E'
              UNION ALL
              SELECT n.Nom_Col, n.Tab_Bng FROM DOC_NUM n JOIN CONF_BLOQ b ON n.Cve_Doc = b.TemplateId WHERE b.ID_BLOQ = @CVE_OPCION AND n.Tipo_Sec = 'E') f
        JOIN TAB_EST_DESC h ON h.ID = f.Tab_Bng
    OPEN Campos
    FETCH NEXT FROM Campos INTO @Campo, @TablaAyuda, @CampoAyuda
    WHILE @@FETCH_STATUS = 0
    BEGIN
        SET @Sql = N'INSERT INTO CAT_AYUDACAPTURA (Tab_Ayuda, Campo_Ayuda, Enc_DetAyuda, Cve_Bloq, Tab_Bloq, Num_Doc, TipoSec, Enc_Det, Campo, Dato) SELECT '
            + QUOTENAME(@TablaAyuda, '''') + N', ' + QUOTENAME(@CampoAyuda, '''') + N', a.CVE_ENC, ' + CAST(@CVE_OPCION AS nvarchar(20)) + N', ' + QUOTENAME(@Tabla, '''')
            + N', d.NUM_DOC, ''E'', d.CVE_ENC, ' + QUOTENAME(@Campo, '''') + N', a.NUM_DOC FROM ' + QUOTENAME(@Tabla) + N' d JOIN ' + QUOTENAME(@TablaAyuda)
            + N' a ON a.' + QUOTENAME(@CampoAyuda) + N' = d.' + QUOTENAME(@Campo) + N' WHERE d.NUM_DOC = ' + CAST(@NUM_DOC AS nvarchar(20))
        EXEC (@Sql)
        FETCH NEXT FROM Campos INTO @Campo, @TablaAyuda, @CampoAyuda
    END
    CLOSE Campos
    DEALLOCATE Campos
END
GO
