-- CONFIG_HDR: creates the header table of virtual book #H# in the layout UpdateFileVirtualBook fills
-- (ihcodo the row's key, ihstpr 0 for a row in force, CVE_BLOQ and USUARIO, then each included column
-- of the book's file, TB_FILES_VIRTUAL_CONF.ORIGINATOR_COL, typed by TIP_COL) and names template #C#
-- as the book's. @#TOSAVE# holds the table's definition.
DECLARE @#TOSAVE# nvarchar(max), @Columna nvarchar(300)
SELECT @#TOSAVE# = N'CREATE TABLE ' + QUOTENAME(HeaderTableName) + N' (ihcodo int IDENTITY(1,1) PRIMARY KEY, ihstpr int NULL, CVE_BLOQ int NULL, USUARIO nvarchar(20) NULL' FROM CONF_BLOQ WHERE ID_BLOQ = #H#
DECLARE Columnas CURSOR FOR
    SELECT QUOTENAME(ORIGINATOR_COL) + CASE UPPER(TIP_COL) WHEN 'NUMERIC' THEN N' decimal(18,4) NULL' WHEN 'DATE' THEN N' datetime NULL' ELSE N' nvarchar(255) NULL' END
    FROM TB_FILES_VIRTUAL_CONF WHERE CVE_BLOQ = #H# AND INC_COL = 'SI' ORDER BY ID_TB_FILES_VIRTUAL_CONF
OPEN Columnas
FETCH NEXT FROM Columnas INTO @Columna
WHILE @@FETCH_STATUS = 0
BEGIN
    SET @#TOSAVE# = @#TOSAVE# + N', ' + @Columna
    FETCH NEXT FROM Columnas INTO @Columna
END
CLOSE Columnas
DEALLOCATE Columnas
EXEC (@#TOSAVE# + N')')
UPDATE CONF_BLOQ SET TemplateId = #C# WHERE ID_BLOQ = #H#
