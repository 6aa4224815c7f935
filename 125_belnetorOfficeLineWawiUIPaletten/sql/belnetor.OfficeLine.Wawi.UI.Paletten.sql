-- 125 (pallet import): the staging table the import file is loaded into (fixed columns of 023's FileImporter, the import
-- columns the mapping options name, the numbers written back, the pallet import date) and the column mapping.
CREATE TABLE abaUIPaletten (
    Mandant smallint NOT NULL,
    ImportID int NOT NULL,
    ID int NOT NULL,
    ConnID int NULL,
    ImportDateiName varchar(255) NULL,
    ImportDatum datetime NULL,
    Importdefinition varchar(50) NULL,
    PalettenImportDatum datetime NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    VaterVersandeinheit bigint NULL,
    VaterBelegjahr smallint NULL,
    PalID int NULL,
    Bruttogewicht decimal(18, 4) NULL,
    Nettogewicht decimal(18, 4) NULL,
    Taragewicht decimal(18, 4) NULL,
    Ladungstraeger varchar(50) NULL,
    LagerplatzID int NULL,
    LagerplatzKurzbezeichnung varchar(50) NULL,
    Lagerkennung varchar(50) NULL,
    Lieferant varchar(20) NULL,
    Kunde varchar(20) NULL,
    Artikelnummer varchar(50) NULL,
    AuspraegungID int NULL,
    EANNummer varchar(50) NULL,
    Menge decimal(18, 4) NULL,
    Mengeneinheit varchar(20) NULL,
    MengeHandelseinheiten decimal(18, 4) NULL,
    MengeVerbrauchereinheiten decimal(18, 4) NULL,
    MEHandelseinheit varchar(20) NULL,
    Charge varchar(50) NULL,
    Verfallsdatum datetime NULL,
    Seriennummer varchar(50) NULL,
    PRIMARY KEY (Mandant, ImportID, ID)
)
GO
CREATE TABLE abaUIPalettenMapping (
    Mandant smallint NOT NULL,
    ImportSpalte varchar(50) NOT NULL,
    ZielKlasse varchar(50) NULL,
    ZielFeld varchar(50) NULL,
    Beschreibung varchar(255) NULL,
    Sichtbar smallint NULL,
    Pflichtfeld smallint NULL,
    AlternativFelder varchar(255) NULL,
    Optionen varchar(255) NULL,
    PRIMARY KEY (Mandant, ImportSpalte)
)
GO
