-- Tables and procedures of belnetor.RENROZO.Seriennummern (027): serial TANs, lock reasons, special releases,
-- serial goods usage
GO
CREATE TABLE abaSeriennummernTan (
    Mandant smallint NOT NULL,
    [Key] varchar(255) NOT NULL,
    Tan int NOT NULL,
    PRIMARY KEY (Mandant, [Key])
)
GO
-- Next serial TAN for a key; a new key starts at @Increment.
CREATE PROCEDURE abaGetSeriennummernTan @Mandant smallint, @Key varchar(255), @Increment int, @Tan int OUTPUT
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM abaSeriennummernTan WHERE Mandant = @Mandant AND [Key] = @Key)
        INSERT INTO abaSeriennummernTan (Mandant, [Key], Tan) VALUES (@Mandant, @Key, 0)
    UPDATE abaSeriennummernTan SET Tan = Tan + @Increment WHERE Mandant = @Mandant AND [Key] = @Key
    SELECT @Tan = Tan FROM abaSeriennummernTan WHERE Mandant = @Mandant AND [Key] = @Key
END
GO
CREATE TABLE abaSeriennummernSonderfreigaben (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    Sonderfreigabe int NOT NULL,
    Bezeichnung varchar(255) NULL,
    FreigabeBearbeiter varchar(255) NULL,
    FreigabeDatum datetime NULL,
    Aktiv smallint NULL,
    StatusDatum datetime NULL,
    StatusBearbeiter varchar(255) NULL,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID, Seriennummer, Sonderfreigabe)
)
GO
CREATE TABLE abaWareneinsatzSeriennummern (
    WareneinsatzID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Seriennummer varchar(255) NULL,
    KeyValue varchar(max) NULL,
    MengeFM decimal(21,8) NULL,
    MengeFMGesamt decimal(21,8) NULL,
    ProzAnteilMengeFM decimal(21,8) NULL,
    WEArtikelnummer varchar(255) NULL,
    WEAuspraegungID int NULL,
    WESeriennummer varchar(255) NULL,
    WEKeyValue varchar(max) NULL,
    MengeMA decimal(21,8) NULL,
    MengeMAGesamt decimal(21,8) NULL,
    Faktor decimal(21,8) NULL,
    MitAufloesenWareneinsatz smallint NULL,
    StatusDatum datetime NULL,
    StatusBearbeiter varchar(255) NULL,
    Datum datetime NULL,
    StatusWareneinsatzIn smallint NULL,
    StatusWareneinsatzOut smallint NULL
)
GO
CREATE TABLE abaWareneinsatzSeriennummernDetailsFM (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Seriennummer varchar(255) NULL,
    KeyValue varchar(max) NULL,
    BelID int NULL,
    Datum datetime NULL,
    Menge decimal(21,8) NULL
)
GO
CREATE TABLE abaWareneinsatzSeriennummernDetailsMA (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Seriennummer varchar(255) NULL,
    KeyValue varchar(max) NULL,
    BelID int NULL,
    Datum datetime NULL,
    Menge decimal(21,8) NULL
)
GO
