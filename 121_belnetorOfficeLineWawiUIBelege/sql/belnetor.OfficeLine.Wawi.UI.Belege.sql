-- 121 (document import): the staging table the import file is loaded into (fixed columns of 023's FileImporter, the
-- import columns the mapping names for MdeBeleg/MdeBelegPosition/Beleg/BelegPosition, the MDE export date written
-- back) and the column mapping (read by 023's UiMappingItem).
CREATE TABLE abaUIBelege (
    Mandant smallint NOT NULL,
    ImportID int NOT NULL,
    ID int NOT NULL,
    ConnID int NULL,
    ImportDateiName varchar(255) NULL,
    ImportDatum datetime NULL,
    Importdefinition varchar(50) NULL,
    MDEExportDatum datetime NULL,
    Empfaenger varchar(20) NULL,
    EmpfaengerExtern varchar(50) NULL,
    EmpfaengerBenutzerdefiniert varchar(50) NULL,
    ILNNummer varchar(20) NULL,
    Referenznummer varchar(50) NULL,
    Belegdatum datetime NULL,
    Belegjahr smallint NULL,
    VorgangID int NULL,
    Artikelnummer varchar(50) NULL,
    ArtikelnummerExtern varchar(50) NULL,
    ArtikelVarianteExtern varchar(50) NULL,
    AuspraegungID int NULL,
    EANNummer varchar(50) NULL,
    Menge decimal(18, 4) NULL,
    MengeBasis decimal(18, 4) NULL,
    Mengeart smallint NULL,
    Einzelpreis decimal(18, 4) NULL,
    Charge varchar(50) NULL,
    Verfallsdatum datetime NULL,
    Seriennummer varchar(50) NULL,
    Versandeinheit bigint NULL,
    PRIMARY KEY (Mandant, ImportID, ID)
)
GO
CREATE TABLE abaUIBelegeMapping (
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
