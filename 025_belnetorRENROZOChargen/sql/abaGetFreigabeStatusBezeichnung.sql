-- Name of a release status (ELBELORChargen/abaSeriennummern.abaFreigabeStatus) in the where-used trees of 025
-- WareneinsatzChargenData and 027 WareneinsatzSeriennummernData: numbers of 011's abaEnum.abaFREIGABE_STATUS, names of
-- 109's FreigabeStatus; no status is Unbekannt. @Mandant and @Modus (1 from the callers) are not read.
CREATE FUNCTION abaGetFreigabeStatusBezeichnung (@Mandant smallint, @Status smallint, @Modus smallint)
RETURNS varchar(255)
AS
BEGIN
    RETURN CASE isnull(@Status, 0) WHEN 0 THEN 'Unbekannt' WHEN 1 THEN 'Gesperrt' WHEN 2 THEN 'Unbeprobt' WHEN 3 THEN 'Freigegeben'
        WHEN 4 THEN 'Sonderfreigabe' END
END
GO
