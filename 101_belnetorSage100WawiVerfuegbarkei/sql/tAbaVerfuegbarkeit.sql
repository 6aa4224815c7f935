-- Tables of the availability check (101): articles whose available quantity is to be recalculated, the stock per
-- delivery date of a run (ConnID), and the log of shifted delivery dates.
CREATE TABLE tAbaVerfuegbarkeitArtikel (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Artikelnummer varchar(50) NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0,
    Datum datetime NULL,
    Herkunft varchar(50) NULL
);
CREATE TABLE tAbaVerfuegbarkeitBestand (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConnID int NOT NULL,
    Mandant smallint NULL,
    Artikelnummer varchar(50) NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0,
    Lieferdatum datetime NULL,
    Bestand decimal(21,8) NULL,
    Menge decimal(21,8) NULL,
    DateDone datetime NULL,
    Datum datetime NULL
);
CREATE TABLE tAbaVerfuegbarkeitLieferterminProtokoll (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    BelId int NOT NULL,
    BelPosId int NOT NULL,
    Artikelnummer varchar(50) NULL,
    AuspraegungId int NOT NULL DEFAULT 0,
    MengeBasis decimal(21,8) NOT NULL DEFAULT 0,
    Liefertermin datetime NULL,
    LieferterminUrsprung datetime NULL,
    Datum datetime NULL,
    Status smallint NULL
);
