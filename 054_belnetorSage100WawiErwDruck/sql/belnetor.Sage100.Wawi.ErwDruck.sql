-- Extended print (054): print rules (abaErwDrucksteuerung) with their documents and users, and the queue of captured
-- documents to print, export and mail (abaErwDrucksteuerungBelege).
CREATE TABLE abaErwDrucksteuerung (
    ID int NOT NULL,
    Bezeichnung varchar(255) NULL,
    Mandant smallint NOT NULL,
    Erfassungsart smallint NULL,
    Belegkennzeichen varchar(255) NULL,
    KtoGruppe varchar(255) NULL,
    Kto varchar(255) NULL,
    KtoRechnungsempfaenger varchar(255) NULL,
    Versandart varchar(255) NULL,
    DruckprozessTAN int NULL,
    Report varchar(255) NULL,
    DruckprozessTANZiel int NULL,
    ReportZiel varchar(255) NULL,
    AnzahlKopien smallint NULL,
    AnzahlOriginale smallint NULL,
    Drucker varchar(255) NULL,
    ExportDateiformat varchar(255) NULL,
    ExportDateiname varchar(255) NULL,
    ExportPfad varchar(255) NULL,
    EmailBenutzerEmailText varchar(255) NULL,
    EmailDateiformat varchar(255) NULL,
    EmailDateiname varchar(255) NULL,
    EmailAbsender varchar(255) NULL,
    EmailAdresseEmpfaenger varchar(255) NULL,
    EmailAdresseCC varchar(255) NULL,
    EmailAdresseBcc varchar(255) NULL,
    EmailSmtpServer varchar(255) NULL,
    EmailSmtpPort int NULL,
    EmailSmtpSkipCertValidation smallint NULL,
    EmailSmtpOverTLS smallint NULL,
    EmailVerschluesselungsprotokoll varchar(255) NULL,
    EmailSmtpUser varchar(255) NULL,
    EmailSmtpPasswort varchar(255) NULL,
    EmailMaxGroesse decimal(19,6) NULL,
    EmailBelegEinzelversand smallint NULL,
    Sprache varchar(255) NULL,
    Rechnungskreis varchar(255) NULL,
    Beschreibung varchar(255) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE abaErwDrucksteuerungDokumente (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    GrundlagenID int NULL,
    Herkunftstyp smallint NULL,
    Name varchar(255) NULL,
    Selektion smallint NULL,
    Quellpfad varchar(255) NULL,
    QuellpfadTrennzeichen varchar(255) NULL,
    Modus smallint NULL,
    Drucker varchar(255) NULL,
    IstEmailEinzelversand smallint NULL,
    EmailAdresseEmpfaenger varchar(255) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE abaErwDrucksteuerungBenutzer (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    GrundlagenID int NULL,
    Benutzer varchar(255) NULL,
    EmailAdresseEmpfaenger varchar(255) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE abaErwDrucksteuerungBelege (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    BelID int NULL,
    Erfassungsart smallint NULL,
    GrundlagenId int NULL,
    Datum datetime NULL,
    Benutzer varchar(255) NULL,
    IstExportiert smallint NULL,
    ExportiertAm datetime NULL,
    IstGedruckt smallint NULL,
    GedrucktAm datetime NULL,
    FehlerText varchar(255) NULL,
    WarnungText varchar(255) NULL,
    IstEmailVersendet smallint NULL,
    EmailVersendetAm datetime NULL,
    BelegStatusDatum datetime NULL,
    [Timestamp] rowversion NULL
)
GO
