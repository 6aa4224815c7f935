-- Tables of belnetor.RENROZO (024): shifts, shift-change schedule, label print queue, PPS goods-usage queue
GO
CREATE TABLE abaProduktionSchichten (
    Mandant smallint NOT NULL,
    SchichtID int NOT NULL,
    Schichtnummer int NULL,
    SchichtArt int NULL,
    Beginn datetime NULL,
    Bearbeiter varchar(255) NULL,
    PRIMARY KEY (Mandant, SchichtID)
)
GO
CREATE TABLE abaSchichtwechsel (
    SchichtwechselID int NOT NULL,
    Mandant smallint NOT NULL,
    MitGesamtfertigmeldung smallint NULL,
    MitUebergabebeleg smallint NULL,
    UebergabebelegAnsicht smallint NULL,
    UebergabebelegDrucker varchar(255) NULL,
    MitNichtGescanntePaletten smallint NULL,
    MitNichtVerarbeitetePaletten smallint NULL,
    MitKommPaletten smallint NULL,
    Toleranz smallint NULL,
    Matchcode varchar(255) NULL,
    GueltigVon datetime NULL,
    GueltigBis datetime NULL,
    PRIMARY KEY (Mandant, SchichtwechselID)
)
GO
CREATE TABLE abaSchichtwechselRhythmus (
    SchichtwechselID int NOT NULL,
    Mandant smallint NOT NULL,
    Wochentag smallint NOT NULL,
    Uhrzeit datetime NOT NULL,
    Schichtnummer int NULL,
    SchichtArt int NULL,
    LetzterWechsel datetime NULL
)
GO
CREATE TABLE abaDruckChargenSerienNr (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    ChargeSerienNr varchar(255) NULL,
    Kennzeichen varchar(255) NULL,
    Drucker varchar(255) NULL,
    Bericht varchar(255) NULL,
    AnzahlEtiketten smallint NULL,
    DruckMitVorschau smallint NULL,
    IstGedruckt smallint NULL
)
GO
CREATE TABLE abaWareneinsatzPps (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Typ smallint NULL,
    KeyValue varchar(max) NULL,
    ErstelltDatum datetime NULL,
    VerarbeitetDatum datetime NULL,
    VerarbeitetStatus smallint NULL
)
GO
