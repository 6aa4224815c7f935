-- Safety stocks of the availability check (101 Sicherheitsbestand.SicherheitsbestandData).
CREATE TABLE tAbaVerfuegbarkeitSicherheitsbestand (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(50) NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0,
    Kto varchar(20) NULL,
    Kennzeichen varchar(3) NULL,
    Standort varchar(50) NULL,
    Bestand decimal(21,8) NULL,
    BestandUrsprung decimal(21,8) NULL,
    BestandReduzieren smallint NULL
);
