-- Pallet production orders without PPS (abaIFA): the order BelID of the pallets (ProdAuftragNr), the internal production
-- order IFBelID it books, and the quantity finished so far.
CREATE TABLE abaPalettenFertigungsAuftraege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    IFBelID int NULL,
    Istmenge decimal(21,8) NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO
