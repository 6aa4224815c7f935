-- 015 (VK release, MdeBelegConverterAbfBelege.CheckLagerbestandReservierungenVk, whole document): -1 when every
-- article of sales document @BelID may be released (abaMdeGetIstFreigabeVkBelegPosZulaessig), 0 when one may not.
CREATE FUNCTION abaMdeGetIstFreigabeVkBelegZulaessig (@Mandant smallint, @BelID int)
RETURNS smallint
AS
BEGIN
    RETURN CASE WHEN EXISTS (SELECT 1 FROM KHKVKBelegePositionen p
                             WHERE p.Mandant = @Mandant AND p.BelID = @BelID AND p.Positionstyp = 1
                               AND dbo.abaMdeGetIstFreigabeVkBelegPosZulaessig(@Mandant, @BelID, p.Artikelnummer, ISNULL(p.AuspraegungID, 0)) = 0)
                THEN 0 ELSE -1 END
END
GO
