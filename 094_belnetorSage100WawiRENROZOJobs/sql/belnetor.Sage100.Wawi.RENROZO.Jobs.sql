-- Tables of the RENROZO jobs (094): pallets reported by the label applicator, with their batches and serial numbers
-- (user fields of the classes ApplikatorPaletten/-PalChargen/-PalSerienNr are further USER_ columns)
GO
CREATE TABLE abaPalEtiApplikatorPaletten (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    MaschinenNr varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    PlatzID int NULL,
    Herstellungsdatum datetime NULL,
    ProdAuftragNr int NULL,
    IstAnbruchPalette smallint NULL,
    Ladungstraeger varchar(255) NULL,
    MengeHandelseinheiten decimal(21,8) NULL,
    IstImportiert smallint NOT NULL DEFAULT 0,
    IstGeaendert smallint NOT NULL DEFAULT 0,
    IstAenderungImportiert smallint NOT NULL DEFAULT 0,
    IstFehler smallint NOT NULL DEFAULT 0,
    Meldungen varchar(4000) NULL,
    IgnoreDruck smallint NOT NULL DEFAULT 0
)
GO
CREATE TABLE abaPalEtiApplikatorPalChargen (
    Versandeinheit bigint NOT NULL,
    Charge varchar(255) NOT NULL,
    Verfallsdatum datetime NULL,
    Menge decimal(21,8) NULL,
    PRIMARY KEY (Versandeinheit, Charge)
)
GO
CREATE TABLE abaPalEtiApplikatorPalSerienNr (
    Versandeinheit bigint NOT NULL,
    SerienNr varchar(255) NOT NULL,
    PRIMARY KEY (Versandeinheit, SerienNr)
)
GO
