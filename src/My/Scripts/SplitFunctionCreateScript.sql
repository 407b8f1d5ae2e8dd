-- Splits a delimited list into rows.
CREATE FUNCTION dbo.Split (@List NVARCHAR(MAX), @Delimiter NVARCHAR(10))
RETURNS @Items TABLE (Item NVARCHAR(4000))
AS
BEGIN
    DECLARE @Pos INT
    WHILE LEN(@List) > 0
    BEGIN
        SET @Pos = CHARINDEX(@Delimiter, @List)
        IF @Pos = 0
        BEGIN
            INSERT INTO @Items (Item) VALUES (@List)
            SET @List = ''
        END
        ELSE
        BEGIN
            INSERT INTO @Items (Item) VALUES (LEFT(@List, @Pos - 1))
            SET @List = SUBSTRING(@List, @Pos + LEN(@Delimiter), LEN(@List))
        END
    END
    RETURN
END
GO
