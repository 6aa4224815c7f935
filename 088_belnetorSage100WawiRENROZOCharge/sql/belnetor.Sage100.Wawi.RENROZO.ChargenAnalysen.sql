-- Tables of the analysis characteristics 088 reads and writes (plainest form: the columns its Data classes use).
-- Ratings of an article characteristic: a value range (operator + value) and its rating.
CREATE TABLE abaArtikelAnalysenMerkmaleBew (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    MerkmalID int NOT NULL,
    Operator varchar(10) NULL,
    WertNum decimal(21,8) NULL,
    WertText varchar(255) NULL,
    WertDate datetime NULL,
    Bewertung decimal(21,8) NULL,
    [Timestamp] rowversion NULL
)
GO
-- Repetitions of an article characteristic (kind of repetition).
CREATE TABLE abaArtikelAnalysenMerkmaleWdh (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    MerkmalID int NOT NULL,
    WiederholungsTyp varchar(50) NOT NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID, MerkmalID, WiederholungsTyp)
)
GO
-- Characteristics per account (customer/supplier) or account group and article or article group.
CREATE TABLE abaArtikelAnalysenMerkmaleKto (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Kto varchar(20) NULL,
    KtoGruppe varchar(20) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Artikelgruppe varchar(20) NULL,
    MerkmalID int NOT NULL,
    Testmethode varchar(255) NULL,
    AnalyseIntervall smallint NULL,
    AnalyseIntervallCounter smallint NULL,
    IstDruckMerkmal smallint NULL,
    SollwertNum decimal(21,8) NULL,
    ToleranzAbsolutMinNum decimal(21,8) NULL,
    ToleranzAbsolutMaxNum decimal(21,8) NULL,
    SollwertText varchar(255) NULL,
    ToleranzAbsolutMinText varchar(255) NULL,
    ToleranzAbsolutMaxText varchar(255) NULL,
    SollwertDate datetime NULL,
    ToleranzAbsolutMinDate datetime NULL,
    ToleranzAbsolutMaxDate datetime NULL,
    Bezeichnung varchar(255) NULL,
    [Timestamp] rowversion NULL
)
GO
-- Characteristics of a production order position (actual values captured in production).
CREATE TABLE abaPpsFaBelegePositionenAnalysenMerkmale (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NOT NULL,
    MerkmalID int NOT NULL,
    Testmethode varchar(255) NULL,
    IstwertOperator varchar(10) NULL,
    IstwertNum decimal(21,8) NULL,
    IstwertText varchar(255) NULL,
    IstwertDate datetime NULL,
    SollwertNum decimal(21,8) NULL,
    ToleranzAbsolutMinNum decimal(21,8) NULL,
    ToleranzAbsolutMaxNum decimal(21,8) NULL,
    SollwertText varchar(255) NULL,
    ToleranzAbsolutMinText varchar(255) NULL,
    ToleranzAbsolutMaxText varchar(255) NULL,
    SollwertDate datetime NULL,
    ToleranzAbsolutMinDate datetime NULL,
    ToleranzAbsolutMaxDate datetime NULL,
    [Timestamp] rowversion NULL
)
GO
-- Characteristics of a production resource position.
CREATE TABLE abaPpsRessourcenPosAnalysenMerkmale (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    BelPosID int NOT NULL,
    MerkmalID int NOT NULL,
    Testmethode varchar(255) NULL,
    IstwertOperator varchar(10) NULL,
    IstwertNum decimal(21,8) NULL,
    IstwertText varchar(255) NULL,
    IstwertDate datetime NULL,
    SollwertNum decimal(21,8) NULL,
    ToleranzAbsolutMinNum decimal(21,8) NULL,
    ToleranzAbsolutMaxNum decimal(21,8) NULL,
    SollwertText varchar(255) NULL,
    ToleranzAbsolutMinText varchar(255) NULL,
    ToleranzAbsolutMaxText varchar(255) NULL,
    SollwertDate datetime NULL,
    ToleranzAbsolutMinDate datetime NULL,
    ToleranzAbsolutMaxDate datetime NULL,
    [Timestamp] rowversion NULL
)
GO
-- First analysis of a batch from its article's characteristics (109 ChargeData calls it with @Aktiv = -1 when a batch
-- is saved): the characteristics of the article variant whose Aktiv matches, once per batch, each under a new AnalysenID.
CREATE PROCEDURE abaspInsertAnalysenByArtikelAnalysen @Mandant smallint, @Artikelnummer varchar(255), @AuspraegungID int, @Charge varchar(255), @Aktiv smallint
AS
BEGIN
    DECLARE @AnalysenID int
    IF NOT EXISTS (SELECT 1 FROM dalnoViaAnalysen WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Charge = @Charge)
    BEGIN
        SELECT @AnalysenID = ISNULL(MAX(AnalysenID), 0) + 1 FROM dalnoViaAnalysen WHERE Mandant = @Mandant
        INSERT INTO dalnoViaAnalysen (Mandant, Artikelnummer, AuspraegungID, Charge, AnalysenID, MerkmalID, Bezeichnung, MerkmalGruppe, Testmethode,
            SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum, SollwertText, ToleranzAbsolutMinText, ToleranzAbsolutMaxText, SollwertDate, ToleranzAbsolutMinDate, ToleranzAbsolutMaxDate)
        SELECT a.Mandant, a.Artikelnummer, a.AuspraegungID, @Charge, @AnalysenID + ROW_NUMBER() OVER (ORDER BY a.MerkmalID) - 1, a.MerkmalID, m.Bezeichnung, m.MerkmalGruppe, a.Testmethode,
            a.SollwertNum, a.ToleranzAbsolutMinNum, a.ToleranzAbsolutMaxNum, a.SollwertText, a.ToleranzAbsolutMinText, a.ToleranzAbsolutMaxText, a.SollwertDate, a.ToleranzAbsolutMinDate, a.ToleranzAbsolutMaxDate
        FROM abaArtikelAnalysenMerkmale a LEFT JOIN abaAnalysenMerkmale m ON m.Mandant = a.Mandant AND m.MerkmalID = a.MerkmalID
        WHERE a.Mandant = @Mandant AND a.Artikelnummer = @Artikelnummer AND a.AuspraegungID = @AuspraegungID AND a.Aktiv = @Aktiv
    END
END
GO
