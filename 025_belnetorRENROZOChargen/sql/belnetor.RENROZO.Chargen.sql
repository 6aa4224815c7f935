-- Tables and procedures of belnetor.RENROZO.Chargen (025): batch numbers (TAN), batch goods usage (Wareneinsatz)
GO
-- Next batch TAN for a key (dalnoViaTan); a new key starts at @Increment.
CREATE PROCEDURE abaGetChargenTan @Mandant smallint, @Key varchar(255), @Increment int, @Tan int OUTPUT
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM dalnoViaTan WHERE Mandant = @Mandant AND [Key] = @Key)
        INSERT INTO dalnoViaTan (Mandant, [Key], Tan) VALUES (@Mandant, @Key, 0)
    UPDATE dalnoViaTan SET Tan = Tan + @Increment WHERE Mandant = @Mandant AND [Key] = @Key
    SELECT @Tan = Tan FROM dalnoViaTan WHERE Mandant = @Mandant AND [Key] = @Key
END
GO
CREATE TABLE abaWareneinsatzChargen (
    WareneinsatzID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL,
    KeyValue varchar(max) NULL,
    MengeFM decimal(21,8) NULL,
    MengeFMGesamt decimal(21,8) NULL,
    ProzAnteilMengeFM decimal(21,8) NULL,
    WEArtikelnummer varchar(255) NULL,
    WEAuspraegungID int NULL,
    WECharge varchar(255) NULL,
    WEKeyValue varchar(max) NULL,
    MengeMA decimal(21,8) NULL,
    MengeMAGesamt decimal(21,8) NULL,
    Faktor decimal(21,8) NULL,
    MitAufloesenWareneinsatz smallint NULL,
    StatusDatum datetime NULL,
    StatusBearbeiter varchar(255) NULL,
    Datum datetime NULL
)
GO
CREATE TABLE abaWareneinsatzChargenDetailsFM (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL,
    KeyValue varchar(max) NULL,
    BelID int NULL,
    Datum datetime NULL,
    Menge decimal(21,8) NULL
)
GO
CREATE TABLE abaWareneinsatzChargenDetailsMA (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL,
    KeyValue varchar(max) NULL,
    BelID int NULL,
    Datum datetime NULL,
    Menge decimal(21,8) NULL
)
GO
CREATE TABLE abaWareneinsatzChargenHierarchieIn (
    WareneinsatzID int NULL,
    Mandant smallint NOT NULL,
    BelID int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL,
    KeyValue varchar(max) NULL,
    MengeFM decimal(21,8) NULL,
    WEArtikelnummer varchar(255) NULL,
    WEAuspraegungID int NULL,
    WECharge varchar(255) NULL,
    WEKeyValue varchar(max) NULL,
    MengeMA decimal(21,8) NULL,
    Faktor decimal(21,8) NULL,
    FaktorToFirstLevel decimal(21,8) NULL,
    KeyValueFirstLevel varchar(4096) NULL,
    KeyValueLevel varchar(4096) NULL,
    [Level] smallint NULL,
    LevelIndex varchar(4096) NULL,
    MitAufloesenWareneinsatz smallint NULL
)
GO
CREATE TABLE abaWareneinsatzChargenHierarchieOut (
    WareneinsatzID int NULL,
    Mandant smallint NOT NULL,
    BelID int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL,
    KeyValue varchar(max) NULL,
    MengeFM decimal(21,8) NULL,
    WEArtikelnummer varchar(255) NULL,
    WEAuspraegungID int NULL,
    WECharge varchar(255) NULL,
    WEKeyValue varchar(max) NULL,
    MengeMA decimal(21,8) NULL,
    Faktor decimal(21,8) NULL,
    FaktorToFirstLevel decimal(21,8) NULL,
    KeyValueFirstLevel varchar(4096) NULL,
    KeyValueLevel varchar(4096) NULL,
    [Level] smallint NULL,
    LevelIndex varchar(4096) NULL,
    MitAufloesenWareneinsatz smallint NULL
)
GO
-- Analysis characteristics (AnalyseMerkmalData) and their article assignment (ArtikelAnalyseMerkmalData)
GO
-- The analyses of a new batch (109 ChargeData.InsertIfNotExists): every active analysis characteristic of the article
-- (its variant or all variants, 0) that the batch does not have yet, with the article's target and tolerances, numbered
-- on from the company's last AnalysenID. @Modus (-1 from the callers) is passed through unread.
CREATE PROCEDURE abaspInsertAnalysenByArtikelAnalysen @Mandant smallint, @Artikel varchar(255), @AuspraegungId int, @Charge varchar(255), @Modus smallint
AS
BEGIN
    INSERT INTO dalnoViaAnalysen (Mandant, Artikelnummer, AuspraegungID, Charge, MerkmalID, Bezeichnung, MerkmalGruppe, Testmethode, Datum,
        AnalysenID, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum, SollwertText, ToleranzAbsolutMinText, ToleranzAbsolutMaxText,
        SollwertDate, ToleranzAbsolutMinDate, ToleranzAbsolutMaxDate)
    SELECT m.Mandant, m.Artikelnummer, @AuspraegungId, @Charge, m.MerkmalID, a.Bezeichnung, a.MerkmalGruppe, isnull(m.Testmethode, a.Testmethode), getdate(),
        (SELECT isnull(max(x.AnalysenID), 0) FROM dalnoViaAnalysen x WHERE x.Mandant = @Mandant) + ROW_NUMBER() OVER (ORDER BY m.MerkmalID), m.SollwertNum, m.ToleranzAbsolutMinNum, m.ToleranzAbsolutMaxNum, m.SollwertText, m.ToleranzAbsolutMinText,
        m.ToleranzAbsolutMaxText, m.SollwertDate, m.ToleranzAbsolutMinDate, m.ToleranzAbsolutMaxDate
    FROM abaArtikelAnalysenMerkmale m
    LEFT JOIN abaAnalysenMerkmale a ON a.Mandant = m.Mandant AND a.MerkmalID = m.MerkmalID
    WHERE m.Mandant = @Mandant AND m.Artikelnummer = @Artikel AND m.AuspraegungID IN (@AuspraegungId, 0) AND isnull(m.Aktiv, -1) <> 0
        AND NOT EXISTS (SELECT 1 FROM dalnoViaAnalysen v WHERE v.Mandant = m.Mandant AND v.Artikelnummer = m.Artikelnummer
            AND v.AuspraegungID = @AuspraegungId AND v.Charge = @Charge AND v.MerkmalID = m.MerkmalID)
END
GO
