-- Pallet production orders without PPS (abaIFA): the order BelID of the pallets (ProdAuftragNr), the internal production
-- order IFBelID it books, and the quantity finished so far; the article, target bin, quantity and state the label jobs
-- (151) read.
CREATE TABLE abaPalettenFertigungsAuftraege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    IFBelID int NULL,
    Istmenge decimal(21,8) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    PlatzID int NULL,
    Fertigungmenge decimal(21,8) NULL,
    IstEingelastet smallint NULL,
    IstBeendet smallint NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO
