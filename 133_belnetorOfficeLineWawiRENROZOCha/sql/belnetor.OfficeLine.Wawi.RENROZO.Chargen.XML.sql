-- Batch origin XML (133): the exports (XMLContentExportData, upload bookkeeping of 051), the imported lots
-- (XMLContentImportData), the lot attributes prepared for a screen (LotData, per connection) and the batch tree of a
-- connection (ChargeNodeData.SaveBaum); the columns the code writes and reads.
CREATE TABLE abaChargeXMLExport (
    ExportId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ExportDateiname varchar(255) NULL,
    ExportDatumUhrzeit datetime NULL,
    ExportBenutzer varchar(50) NULL,
    Mandant smallint NOT NULL,
    SupplierCode varchar(50) NULL,
    Artikel varchar(50) NULL,
    AuspraegungId int NULL,
    Charge varchar(50) NULL,
    WEArtikel varchar(50) NULL,
    WEAuspraegungId int NULL,
    WECharge varchar(50) NULL,
    XMLInhalt nvarchar(max) NULL,
    UploadDatumUhrzeit datetime NULL,
    UploadStatus varchar(255) NULL
)
GO
CREATE TABLE abaChargeXML (
    ImportId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ImportDateiname varchar(255) NULL,
    ImportDatumUhrzeit datetime NULL,
    SupplierCode varchar(50) NULL,
    ImportBenutzer varchar(50) NULL,
    Mandant smallint NOT NULL,
    Artikel varchar(50) NULL,
    AuspraegungId int NULL,
    Charge varchar(50) NULL,
    XMLInhalt nvarchar(max) NULL,
    ImportStatus varchar(max) NULL
)
GO
CREATE TABLE abaChargeXMLAttributes (
    ConnId int NOT NULL,
    Mandant smallint NOT NULL,
    Ebene int NULL,
    Artikel varchar(50) NULL,
    AuspraegungId int NULL,
    Charge varchar(50) NULL,
    WEArtikel varchar(50) NULL,
    WEAuspraegungId int NULL,
    WECharge varchar(50) NULL,
    ProductName varchar(255) NULL,
    ContractNumber varchar(255) NULL,
    TeilstueckTierart varchar(255) NULL,
    Tierart varchar(255) NULL,
    TeilstueckTag varchar(10) NULL,
    TeilstueckWert varchar(255) NULL,
    LandDerAufzucht varchar(255) NULL,
    RegionDerAufzuchtTag varchar(10) NULL,
    RegionDerAufzuchtWert varchar(255) NULL,
    DatumDerSchlachtungVon datetime NULL,
    DatumDerSchlachtungBis datetime NULL,
    DatumDerZerlegungVon datetime NULL,
    DatumDerZerlegungBis datetime NULL,
    DatumDerVorVerarbeitungVon datetime NULL,
    DatumDerVorVerarbeitungBis datetime NULL,
    DatumDerVerarbeitungVon datetime NULL,
    DatumDerVerarbeitungBis datetime NULL,
    DatumDerFertigstellung datetime NULL
)
GO
CREATE TABLE abaChargeXMLAttributesAdressen (
    ConnId int NOT NULL,
    Mandant smallint NOT NULL,
    Ebene int NULL,
    Artikel varchar(50) NULL,
    AuspraegungId int NULL,
    Charge varchar(50) NULL,
    WEArtikel varchar(50) NULL,
    WEAuspraegungId int NULL,
    WECharge varchar(50) NULL,
    AddressElement smallint NULL,
    PosIndex int NULL,
    City varchar(255) NULL,
    Country varchar(10) NULL,
    Zip varchar(20) NULL,
    [State] varchar(255) NULL
)
GO
CREATE TABLE dalnoViaBaum (
    ConnId int NOT NULL,
    Mandant smallint NOT NULL,
    Artikel varchar(50) NOT NULL,
    AuspraegungId int NOT NULL,
    Charge varchar(50) NOT NULL,
    Ebene int NOT NULL,
    ParentArtikel varchar(50) NOT NULL,
    ParentAuspraegungId int NOT NULL,
    ParentCharge varchar(50) NOT NULL
)
GO
