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
CREATE TABLE abaAnalysenMerkmale (
    Mandant smallint NOT NULL,
    MerkmalID int NOT NULL,
    Bezeichnung varchar(255) NULL,
    MerkmalGruppe int NULL,
    Testmethode varchar(255) NULL,
    Aktiv smallint NULL,
    Nks smallint NULL,
    Type smallint NULL,
    Size int NULL,
    ComboBoxMode smallint NULL,
    ComboBoxSource varchar(255) NULL,
    ComboBoxLimitToList smallint NULL,
    Nullable smallint NULL,
    AnzeigeIndex int NULL,
    MitProbenPalette smallint NULL,
    MitProbenQuelle smallint NULL,
    IstBewertungRelativ smallint NULL,
    MDE smallint NULL,
    MitBelegdruck smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, MerkmalID)
)
GO
CREATE TABLE abaArtikelAnalysenMerkmale (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    MerkmalID int NOT NULL,
    Testmethode varchar(255) NULL,
    AnalyseIntervall smallint NULL,
    AnalyseIntervallCounter smallint NULL,
    SollwertNum decimal(21,8) NULL,
    ToleranzAbsolutMinNum decimal(21,8) NULL,
    ToleranzAbsolutMaxNum decimal(21,8) NULL,
    SollwertText varchar(255) NULL,
    ToleranzAbsolutMinText varchar(255) NULL,
    ToleranzAbsolutMaxText varchar(255) NULL,
    SollwertDate datetime NULL,
    ToleranzAbsolutMinDate datetime NULL,
    ToleranzAbsolutMaxDate datetime NULL,
    Vererbbar smallint NULL,
    MDE smallint NULL,
    MitBelegdruck smallint NULL,
    AuspraegungID int NOT NULL,
    ArtMerkmal varchar(255) NULL,
    Sollwert varchar(255) NULL,
    ToleranzAbsolutMin varchar(255) NULL,
    ToleranzAbsolutMax varchar(255) NULL,
    AnalyseIntervallModus smallint NULL,
    PflichtwertModus smallint NULL,
    AnzeigeIndex smallint NULL,
    Aktiv smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID, MerkmalID)
)
GO
