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
    IgnoreDruck smallint NOT NULL DEFAULT 0,
    -- further columns the VB applicator import (151) reads: the pallet's batch, its running number in the order, the
    -- layer separator and packing scheme, the consumer units
    Charge varchar(255) NULL,
    Verfallsdatum datetime NULL,
    LfdNummerInFA varchar(255) NULL,
    Lagentrenner varchar(255) NULL,
    MengeVerbrauchereinheiten decimal(21,8) NULL,
    AnzahlIEKartonProLage int NULL,
    AnzahlLagen int NULL,
    USER_IgnoreVerarbeiten smallint NULL
)
GO
CREATE TABLE abaPalEtiApplikatorPalChargen (
    Versandeinheit bigint NOT NULL,
    Charge varchar(255) NOT NULL,
    Verfallsdatum datetime NULL,
    Menge decimal(21,8) NULL,
    -- order and running numbers of the batch (151)
    AnzeigeIndex int NULL,
    LfdNummerInCharge int NULL,
    LfdNummerInArtikelCharge int NULL,
    PRIMARY KEY (Versandeinheit, Charge)
)
GO
CREATE TABLE abaPalEtiApplikatorPalSerienNr (
    Versandeinheit bigint NOT NULL,
    SerienNr varchar(255) NOT NULL,
    PRIMARY KEY (Versandeinheit, SerienNr)
)
GO
