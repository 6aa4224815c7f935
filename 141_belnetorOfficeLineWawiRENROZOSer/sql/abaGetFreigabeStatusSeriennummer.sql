-- Release status of a serial number (abaSeriennummern.abaFreigabeStatus) from its USER_IstFreigegeben (-1 released, 0 blocked,
-- NULL unchecked); numbers of 011's abaEnum.abaFREIGABE_STATUS. Written by 141 SeriennummernFreigabeSql.
CREATE FUNCTION abaGetFreigabeStatusSeriennummer (@Mandant smallint, @Artikel varchar(255), @AuspraegungID int, @Seriennummer varchar(255), @IstFreigegeben smallint)
RETURNS smallint
AS
BEGIN
    RETURN CASE WHEN @IstFreigegeben = -1 THEN 3 WHEN @IstFreigegeben = 0 THEN 1 ELSE 2 END
END
GO
