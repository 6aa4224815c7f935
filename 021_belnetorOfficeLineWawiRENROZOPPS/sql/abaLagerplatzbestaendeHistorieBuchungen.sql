-- 021 (SqlPps, LagerbestaendeHistorieBuchung): the stock bookings counted into a historic bin stock (ID) per place, article
-- and variant, by booking (BuchungsID; a production feedback's handle) and mode (Modus, abaPpsEnum.LagerAktualisierenHistorie),
-- and their batches and serial numbers.
CREATE TABLE abaLagerplatzbestaendeHistorieBuchungen (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    PlatzID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Modus smallint NOT NULL,
    BuchungsID int NOT NULL,
    MengeBasis decimal(21,8) NULL,
    MengeLager decimal(21,8) NULL,
    PRIMARY KEY (ID, Mandant, PlatzID, Artikelnummer, AuspraegungID, Modus, BuchungsID)
)
GO
CREATE TABLE abaLagerplatzbestaendeHistorieBuchungenChargen (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    PlatzID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Modus smallint NOT NULL,
    BuchungsID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(21,8) NULL,
    PRIMARY KEY (ID, Mandant, PlatzID, Artikelnummer, AuspraegungID, Modus, BuchungsID, Charge)
)
GO
CREATE TABLE abaLagerplatzbestaendeHistorieBuchungenSerienNr (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    PlatzID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Modus smallint NOT NULL,
    BuchungsID int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    PRIMARY KEY (ID, Mandant, PlatzID, Artikelnummer, AuspraegungID, Modus, BuchungsID, Seriennummer)
)
GO
