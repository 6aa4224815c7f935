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
    ToleranzAbsolutMin varchar(255) NULL,
    ToleranzAbsolutMax varchar(255) NULL,
    AnalyseIntervallModus smallint NULL,
    PflichtwertModus smallint NULL,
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
