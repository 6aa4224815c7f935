-- Release status of a batch (ELBELORChargen.abaFreigabeStatus) from its USER_IstFreigegeben (-1 released, 0 blocked,
-- NULL unchecked); numbers of 011's abaEnum.abaFREIGABE_STATUS. Written by 138 ChargenItemSql and 173.
CREATE FUNCTION abaGetFreigabeStatusCharge (@Mandant smallint, @Artikel varchar(255), @AuspraegungID int, @Charge varchar(255), @IstFreigegeben smallint)
RETURNS smallint
AS
BEGIN
    RETURN CASE WHEN @IstFreigegeben = -1 THEN 3 WHEN @IstFreigegeben = 0 THEN 1 ELSE 2 END
END
GO
