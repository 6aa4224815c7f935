-- Print table of the print add-ins (140) in the print database (one made by the host from this schema), per print
-- connection (ConnId) and print line (ID):
-- the batch details of a print line (ChargenPrintDataProvider).
CREATE TABLE abaTblPrintChargenDetails (
    ID int NULL,
    ConnId int NULL,
    DruckIndex int NULL,
    BelID int NULL,
    Artikelnummer varchar(50) NULL,
    Charge varchar(50) NULL,
    Verfallsdatum datetime NULL,
    FABelID int NULL,
    Bezeichnung1 varchar(80) NULL,
    Bezeichnung2 varchar(80) NULL,
    Belegnummer varchar(50) NULL,
    ReferenzBelID int NULL,
    Referenznummer varchar(50) NULL,
    Referenzzeichen varchar(50) NULL,
    BelPosIDs varchar(255) NULL,
    Positionsnummern varchar(255) NULL,
    LiefermengeBasis decimal(19,6) NULL,
    LiefermengeBasisME varchar(20) NULL,
    Liefermenge decimal(19,6) NULL,
    LiefermengeNks smallint NULL,
    LiefermengeME varchar(20) NULL,
    Chargenmenge decimal(19,6) NULL,
    ChargenmengeME varchar(20) NULL,
    ChargenmengeBasis decimal(19,6) NULL,
    ChargenmengeBasisME varchar(20) NULL,
    ChargenmengeNks smallint NULL,
    PalettennummernKurz varchar(255) NULL,
    PalettennummernLang varchar(255) NULL
)
GO
