-- Release status of a pallet (abaPaletten.FreigabeStatus) from its IstFreigegeben (-1 released, 0 blocked, NULL unchecked);
-- numbers of 011's abaEnum.abaFREIGABE_STATUS. Written by 019 SqlPaletten and 151 EtikettenJob.
CREATE FUNCTION abaGetFreigabeStatusPalette (@Mandant smallint, @Versandeinheit varchar(255), @Belegjahr smallint, @IstFreigegeben smallint)
RETURNS smallint
AS
BEGIN
    RETURN CASE WHEN @IstFreigegeben = -1 THEN 3 WHEN @IstFreigegeben = 0 THEN 1 ELSE 2 END
END
GO
