-- Where-used tree of a material serial number up to the products it went into (027
-- WareneinsatzSeriennummernData.GetHierarchieOut), as 025's abaRvbWareneinsatzChargenOut over abaWareneinsatzSeriennummern:
-- the rows with WEKeyValue = @weKeyValue are the first level ("000.0001"), then the rows whose material is the product of
-- a row above, numbered by product ("000.0001.0002").
CREATE FUNCTION abaRvbWareneinsatzSeriennummernOut (@Mandant smallint, @weKeyValue varchar(max), @ebene smallint)
RETURNS TABLE
AS
RETURN
WITH Nummeriert AS (
    SELECT w.*, ROW_NUMBER() OVER (PARTITION BY w.Mandant, w.WEKeyValue ORDER BY w.Artikelnummer, w.AuspraegungID, w.Seriennummer, w.WareneinsatzID) AS Nr
    FROM abaWareneinsatzSeriennummern w WHERE w.Mandant = @Mandant
), Kette AS (
    SELECT w.WareneinsatzID, w.Mandant, w.BelID, w.Artikelnummer, w.AuspraegungID, w.Seriennummer, w.KeyValue, w.MengeFM,
        w.WEArtikelnummer, w.WEAuspraegungID, w.WESeriennummer, w.WEKeyValue, w.MengeMA, w.Faktor, CAST(w.Faktor AS decimal(21,8)) AS FaktorToFirstLevel,
        CAST(w.WEKeyValue AS varchar(4096)) AS KeyValueFirstLevel, CAST(w.WEKeyValue AS varchar(4096)) AS KeyValueLevel, 0 AS [Level],
        CAST('000.0001' AS varchar(4096)) AS LevelIndex, w.MitAufloesenWareneinsatz
    FROM Nummeriert w WHERE w.WEKeyValue = @weKeyValue
    UNION ALL
    SELECT c.WareneinsatzID, c.Mandant, c.BelID, c.Artikelnummer, c.AuspraegungID, c.Seriennummer, c.KeyValue, c.MengeFM,
        c.WEArtikelnummer, c.WEAuspraegungID, c.WESeriennummer, c.WEKeyValue, c.MengeMA, c.Faktor, CAST(p.FaktorToFirstLevel * c.Faktor AS decimal(21,8)),
        p.KeyValueFirstLevel, CAST(p.KeyValueLevel + ';' + c.WEKeyValue AS varchar(4096)), p.[Level] + 1,
        CAST(p.LevelIndex + '.' + RIGHT('0000' + CAST(c.Nr AS varchar(4)), 4) AS varchar(4096)), c.MitAufloesenWareneinsatz
    FROM Nummeriert c
    INNER JOIN Kette p ON p.Mandant = c.Mandant AND p.KeyValue = c.WEKeyValue
    WHERE p.MitAufloesenWareneinsatz = -1 AND (isnull(@ebene, 0) = 0 OR p.[Level] + 1 < @ebene)
      AND CHARINDEX(';' + c.WEKeyValue + ';', ';' + p.KeyValueLevel + ';') = 0
)
SELECT WareneinsatzID, Mandant, BelID, Artikelnummer, AuspraegungID, Seriennummer, KeyValue, MengeFM, WEArtikelnummer, WEAuspraegungID, WESeriennummer,
    WEKeyValue, MengeMA, Faktor, FaktorToFirstLevel, KeyValueFirstLevel, KeyValueLevel, [Level], LevelIndex, MitAufloesenWareneinsatz
FROM Kette
GO
