-- 021 (BasicFunctions.SaveLagerbestaendeHistorisch, SqlPps, ArtikelRueckmeldung): the historic bin stock (snapshot ID, drawn as
-- a belnetor TAN) per place, article and variant with its batches, serial numbers and pallets; BestandBerechnet is the stock
-- counted for the place (the stock update zeroes the pallets of a place counted at 0).
CREATE TABLE abaLagerplatzbestaendeHistorie (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    PlatzID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Datum datetime NULL,
    Bestand decimal(21,8) NULL,
    BestandBerechnet decimal(21,8) NULL,
    MittlererEK decimal(21,8) NULL,
    PRIMARY KEY (ID, Mandant, PlatzID, Artikelnummer, AuspraegungID)
)
GO
CREATE TABLE abaLagerplatzbestaendeHistorieChargen (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    PlatzID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Bestand decimal(21,8) NULL,
    BestandBerechnet decimal(21,8) NULL,
    Chargenpreis decimal(21,8) NULL,
    PRIMARY KEY (ID, Mandant, PlatzID, Artikelnummer, AuspraegungID, Charge)
)
GO
CREATE TABLE abaLagerplatzbestaendeHistorieSerienNr (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    PlatzID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    Bestand decimal(21,8) NULL,
    BestandBerechnet decimal(21,8) NULL,
    PRIMARY KEY (ID, Mandant, PlatzID, Artikelnummer, AuspraegungID, Seriennummer)
)
GO
CREATE TABLE abaLagerplatzbestaendeHistoriePaletten (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    PlatzID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    PRIMARY KEY (ID, Mandant, PlatzID, Artikelnummer, AuspraegungID, Versandeinheit, Belegjahr)
)
GO
