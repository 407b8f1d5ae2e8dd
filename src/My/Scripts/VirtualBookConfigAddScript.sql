-- CONFIG_ADD: registers virtual book #H# in the book catalogue the engine reads (p_Bloques).
INSERT INTO p_Bloques (Cve_bloq, Nombre_bloq, NOMBRE_ALT, NOMBRE_DET)
SELECT ID_BLOQ, Name, HeaderTableName, DetailTableName FROM CONF_BLOQ WHERE ID_BLOQ = #H#
