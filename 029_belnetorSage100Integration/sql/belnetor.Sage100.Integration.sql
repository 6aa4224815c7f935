-- Tables of belnetor.Sage100.Integration (029)
GO
CREATE TABLE abaEigenschaften (
    Mandant smallint NOT NULL,
    Typ smallint NOT NULL,
    Eigenschaft int NOT NULL,
    Bereich varchar(255) NOT NULL,
    Datentyp smallint NULL,
    Cache smallint NULL,
    Wert varchar(255) NULL,
    Bezeichnung varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Typ, Eigenschaft, Bereich)
)
GO
CREATE TABLE abaEigenschaftenEigenschaften (
    Eigenschaft int NOT NULL,
    Bezeichnung varchar(255) NULL,
    PRIMARY KEY (Eigenschaft)
)
GO
CREATE TABLE abaLaendergruppen (
    LandgruppeId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    SoftwareId int NULL,
    Gruppe varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Timestamp rowversion NULL
)
GO
CREATE TABLE abaLaendergruppenLaender (
    Mandant smallint NOT NULL,
    LandgruppeId int NOT NULL,
    Land varchar(255) NOT NULL,
    PRIMARY KEY (Mandant, LandgruppeId, Land)
)
GO
CREATE TABLE abaMailVersand (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    SoftwareId int NULL,
    VerursacherTyp smallint NULL,
    VerursacherBezeichnung varchar(255) NULL,
    VerursacherName varchar(255) NULL,
    ErstelltDatum datetime NULL,
    MailTo varchar(255) NULL,
    MailToCc varchar(255) NULL,
    MailToBcc varchar(255) NULL,
    MailFrom varchar(255) NULL,
    MailSubject varchar(255) NULL,
    MailBody varchar(max) NULL,
    MailAtt varchar(max) NULL,
    IstGesendet smallint NULL,
    GesendetDatum datetime NULL,
    IstFehlgeschlagen smallint NULL,
    Meldungen varchar(max) NULL,
    Timestamp rowversion NULL
)
GO
CREATE TABLE abaStandorte (
    Mandant smallint NOT NULL,
    Standort varchar(255) NOT NULL,
    AdresseWarenempfaenger int NULL,
    DefaultKunde varchar(255) NULL,
    ModusRetrogradBuchen smallint NULL,
    PRIMARY KEY (Mandant, Standort)
)
GO
CREATE TABLE abaStandorteArtikel (
    Mandant smallint NOT NULL,
    Standort varchar(255) NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    PlatzID int NULL,
    IstRetrogradBuchen smallint NULL,
    PRIMARY KEY (Mandant, Standort, Artikelnummer, AuspraegungID)
)
GO
CREATE TABLE abaDispoStapelStandorte (
    Mandant smallint NOT NULL,
    Standort varchar(255) NOT NULL,
    Stapelkennung varchar(255) NOT NULL,
    Stapeltyp smallint NULL,
    PRIMARY KEY (Mandant, Stapelkennung, Standort)
)
GO
CREATE TABLE abaFeiertage (
    Mandant smallint NOT NULL,
    Datum datetime NOT NULL,
    Adresse int NOT NULL,
    Bezeichnung varchar(255) NULL,
    PRIMARY KEY (Mandant, Datum, Adresse)
)
GO
-- Adds @days working days (negative: goes back) to @datum; Saturdays, Sundays and the company's holidays are skipped.
CREATE FUNCTION abaAddWorkingDays (@mandant smallint, @datum datetime, @days int)
RETURNS datetime
AS
BEGIN
    DECLARE @step int = CASE WHEN @days < 0 THEN -1 ELSE 1 END
    DECLARE @left int = ABS(@days)
    DECLARE @d datetime = CAST(@datum AS date)
    WHILE @left > 0
    BEGIN
        SET @d = DATEADD(day, @step, @d)
        IF DATEPART(weekday, @d) NOT IN (1, 7) AND NOT EXISTS (SELECT 1 FROM abaFeiertage WHERE Mandant = @mandant AND Datum = @d AND Adresse = 0)
            SET @left = @left - 1
    END
    RETURN @d
END
GO
