-- Tables of belnetor.OfficeLine.Wawi.Verleihung (135): rental movement types, jobs, movements, stock, lots
GO
CREATE TABLE abaVerleihbewegungsarten (
    Mandant smallint NOT NULL,
    Kennung smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    Wirkung smallint NULL,
    Optionen int NULL,
    Standardtext varchar(255) NULL,
    PRIMARY KEY (Mandant, Kennung)
)
GO
CREATE TABLE abaVerleihbuchungenJobs (
    Mandant smallint NOT NULL,
    Job int NOT NULL,
    Erfassungsdatum datetime NULL,
    Bewegungsdatum datetime NULL,
    BewegungsartKennung smallint NULL,
    Memo varchar(255) NULL,
    Benutzer varchar(255) NULL,
    Referenz varchar(255) NULL,
    JobKomplement int NULL,
    IstIntern smallint NULL,
    PRIMARY KEY (Mandant, Job)
)
GO
CREATE TABLE abaVerleihbuchungen (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Job int NULL,
    Artikelnummer varchar(255) NULL,
    Empfaenger varchar(255) NULL,
    MengeBasis decimal(21,8) NULL,
    BestandBasis decimal(21,8) NULL,
    Seriennummern smallint NULL,
    Chargen smallint NULL,
    Partie smallint NULL,
    Meldung varchar(2000) NULL,
    Wirkung smallint NULL,
    Status smallint NULL,
    MittlererEK decimal(21,8) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE abaVerleihbuchungenSerienNr (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Seriennummer varchar(255) NOT NULL
)
GO
CREATE TABLE abaVerleihbuchungenChargen (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(21,8) NULL
)
GO
CREATE TABLE abaVerleihbuchungenPartie (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Partie varchar(255) NOT NULL,
    Menge decimal(21,8) NULL
)
GO
CREATE TABLE abaVerleihbestaende (
    Mandant smallint NOT NULL,
    Empfaenger varchar(255) NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Bestand decimal(21,8) NOT NULL DEFAULT 0,
    LetzteBewegung datetime NULL,
    Seriennummern smallint NULL,
    Chargen smallint NULL,
    Partie smallint NULL,
    PRIMARY KEY (Mandant, Empfaenger, Artikelnummer)
)
GO
CREATE TABLE abaVerleihbestaendeSerienNr (
    Mandant smallint NOT NULL,
    Empfaenger varchar(255) NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Seriennummer varchar(255) NOT NULL
)
GO
CREATE TABLE abaVerleihbestaendeChargen (
    Mandant smallint NOT NULL,
    Empfaenger varchar(255) NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(21,8) NULL
)
GO
CREATE TABLE abaVerleihbestaendePartie (
    Mandant smallint NOT NULL,
    Empfaenger varchar(255) NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Partie varchar(255) NOT NULL,
    Menge decimal(21,8) NULL,
    MittlererEK decimal(21,8) NULL
)
GO
-- Protocol of booked jobs (BasicFunctions.AbfVerleihBewegungsProtokoll).
CREATE TABLE abaVerleihbewegungsprotokoll (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Job int NOT NULL,
    Bewegungsdatum datetime NULL,
    Benutzer varchar(255) NULL,
    Zeitpunkt datetime NULL
)
GO
-- Lot master: accounts and unit prices of the provisions booked for a lot (PartieDataProvider, PartieBookingManager).
CREATE TABLE abaVerleihPartie (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Partie varchar(255) NOT NULL,
    KontoGP varchar(255) NULL,
    GegenKontoGP varchar(255) NULL,
    EinzelpreisGP decimal(21,8) NULL,
    KontoFraht varchar(255) NULL,
    GegenKontoFraht varchar(255) NULL,
    EinzelpreisFraht decimal(21,8) NULL,
    PRIMARY KEY (Mandant, Artikelnummer, Partie)
)
GO
-- The lots of a document position (Erfassungsart 4000 = sales, 4100 = purchase) with the transaction numbers of their postings.
CREATE TABLE abaVerleihBelegPositionenPartie (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Erfassungsart smallint NOT NULL,
    BelID int NULL,
    BelPosID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    Partie varchar(255) NOT NULL,
    Menge decimal(21,8) NULL,
    FibuTanGP int NULL,
    FibuTanFraht int NULL
)
GO
