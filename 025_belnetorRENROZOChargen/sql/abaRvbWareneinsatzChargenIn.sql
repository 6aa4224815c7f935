-- Where-used tree of a product batch down through its material batches (025 WareneinsatzChargenData.GetHierarchieIn):
-- the rows of abaWareneinsatzChargen with KeyValue = @keyValue are the first level ([Level] 0), then the rows whose
-- product is the material of a row above (MitAufloesenWareneinsatz -1), up to @ebene levels (0: all). LevelIndex is the
-- tree path "000.0001.0002" (siblings numbered by WareneinsatzID, as 025's RebuildWareneinsatzIn), KeyValueLevel the
-- product keys of the path, FaktorToFirstLevel the material per unit of the first-level product. @keyValue NULL (and
-- @Mandant NULL): every product is a first level (the view abaRvbWareneinsatzChargenIn that 104 reads).
CREATE FUNCTION abaRvbWareneinsatzChargenIn (@Mandant smallint, @keyValue varchar(max), @ebene smallint)
RETURNS TABLE
AS
RETURN
WITH Nummeriert AS (
    SELECT w.*, ROW_NUMBER() OVER (PARTITION BY w.Mandant, w.KeyValue ORDER BY w.WareneinsatzID) AS Nr
    FROM abaWareneinsatzChargen w WHERE (w.Mandant = @Mandant OR @Mandant IS NULL)
), Kette AS (
    SELECT w.WareneinsatzID, w.Mandant, w.BelID, w.Artikelnummer, w.AuspraegungID, w.Charge, w.KeyValue, w.MengeFM,
        w.WEArtikelnummer, w.WEAuspraegungID, w.WECharge, w.WEKeyValue, w.MengeMA, w.Faktor, CAST(w.Faktor AS decimal(21,8)) AS FaktorToFirstLevel,
        CAST(w.KeyValue AS varchar(4096)) AS KeyValueFirstLevel, CAST(w.KeyValue AS varchar(4096)) AS KeyValueLevel, 0 AS [Level],
        CAST('000.' + RIGHT('0000' + CAST(w.Nr AS varchar(4)), 4) AS varchar(4096)) AS LevelIndex, w.MitAufloesenWareneinsatz
    FROM Nummeriert w WHERE (w.KeyValue = @keyValue OR @keyValue IS NULL)
    UNION ALL
    SELECT c.WareneinsatzID, c.Mandant, c.BelID, c.Artikelnummer, c.AuspraegungID, c.Charge, c.KeyValue, c.MengeFM,
        c.WEArtikelnummer, c.WEAuspraegungID, c.WECharge, c.WEKeyValue, c.MengeMA, c.Faktor, CAST(p.FaktorToFirstLevel * c.Faktor AS decimal(21,8)),
        p.KeyValueFirstLevel, CAST(p.KeyValueLevel + ';' + c.KeyValue AS varchar(4096)), p.[Level] + 1,
        CAST(p.LevelIndex + '.' + RIGHT('0000' + CAST(c.Nr AS varchar(4)), 4) AS varchar(4096)), c.MitAufloesenWareneinsatz
    FROM Nummeriert c
    INNER JOIN Kette p ON p.Mandant = c.Mandant AND p.WEKeyValue = c.KeyValue
    WHERE p.MitAufloesenWareneinsatz = -1 AND (isnull(@ebene, 0) = 0 OR p.[Level] + 1 < @ebene)
      AND CHARINDEX(';' + c.KeyValue + ';', ';' + p.KeyValueLevel + ';') = 0
)
SELECT WareneinsatzID, Mandant, BelID, Artikelnummer, AuspraegungID, Charge, KeyValue, MengeFM, WEArtikelnummer, WEAuspraegungID, WECharge,
    WEKeyValue, MengeMA, Faktor, FaktorToFirstLevel, KeyValueFirstLevel, KeyValueLevel, [Level], LevelIndex, MitAufloesenWareneinsatz
FROM Kette
GO
