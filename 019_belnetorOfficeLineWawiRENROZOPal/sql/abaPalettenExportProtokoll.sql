-- Log of the pallet / transport unit exports (ExportHelper): one row per exported line under an export BelID.
CREATE TABLE abaPalettenExportProtokoll (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    Produktionsdatum datetime NULL,
    Menge decimal(21,8) NULL,
    Charge varchar(255) NULL,
    MHD datetime NULL,
    Freigabe varchar(255) NULL,
    Transporteinheit varchar(255) NULL,
    ProdAuftragNr int NULL,
    PRIMARY KEY (Mandant, BelID, BelPosID)
)
GO
