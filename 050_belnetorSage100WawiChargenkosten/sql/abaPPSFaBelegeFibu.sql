-- 050 belnetor.Sage100.Wawi.Chargenkosten: the accounting postings of a production order's batch costs (FaBelegFibu), one
-- row per order, article, batch and cost type (FibuTan = the posted transaction).
CREATE TABLE abaPPSFaBelegeFibu (
    Mandant smallint NOT NULL,
    FaBelId int NOT NULL,
    Artikelnummer varchar(50) NOT NULL,
    AuspraegungId int NOT NULL,
    Charge varchar(50) NOT NULL,
    KostenType smallint NOT NULL,
    KtoSoll varchar(20) NULL,
    KtoHaben varchar(20) NULL,
    Menge decimal(21,8) NULL,
    Kosten decimal(21,8) NULL,
    Betrag decimal(21,8) NULL,
    FibuTan int NULL,
    UebergabeDatum datetime NULL,
    Fehler varchar(max) NULL,
    PRIMARY KEY (Mandant, FaBelId, Artikelnummer, AuspraegungId, Charge, KostenType)
)
GO
