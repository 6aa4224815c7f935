-- Tables of belnetor.Shared.Data (109)
GO
CREATE TABLE abaSeriennummern (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungId int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    Verfallsdatum datetime NULL,
    Langtext varchar(max) NULL,
    Charge varchar(255) NULL,
    abaFreigabeStatus smallint NULL,
    USER_ErstelltDatum datetime NULL,
    USER_SerienNrExtern varchar(255) NULL,
    USER_SerienNrExternBemerkung varchar(255) NULL,
    USER_FaBelID int NULL,
    USER_Freigabedatum datetime NULL,
    USER_FreigegebenVon varchar(255) NULL,
    USER_IstFreigegeben smallint NULL,
    USER_IstInaktiv smallint NULL,
    USER_Kostenstelle varchar(255) NULL,
    USER_Kostentraeger varchar(255) NULL,
    USER_MaschinenNr varchar(255) NULL,
    USER_Probenpalette varchar(255) NULL,
    USER_SchichtID int NULL,
    USER_Schichtnummer int NULL,
    USER_Sperrgrund smallint NULL,
    Timestamp rowversion NULL,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungId, Seriennummer)
)
GO
CREATE TABLE abaSeriennummernFreigabeStatusTracking (
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    Seriennummer varchar(255) NULL,
    FreigabeStatusNeu smallint NULL,
    StatusDatum datetime NULL,
    FreigabeStatus smallint NULL,
    Kommentar varchar(255) NULL,
    MitPaletten smallint NULL,
    NurPalettenInBestand smallint NULL,
    Rekursiv smallint NULL,
    StatusBenutzer varchar(255) NULL,
    Benutzer varchar(255) NULL,
    Grund int NULL,
    GrundBezeichnung varchar(255) NULL,
    Massnahme varchar(255) NULL
)
GO
CREATE TABLE abaDruckJob (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Benutzer varchar(255) NULL,
    Datum datetime NULL
)
GO
CREATE TABLE abaDruckAppDesignerEinstellungen (
    Mandant smallint NULL,
    EtikettenTyp smallint NULL,
    PartnerId varchar(255) NULL,
    PackageId varchar(255) NULL,
    GroupName varchar(255) NULL
)
GO
