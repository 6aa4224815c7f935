-- Print table of the print add-ins (140) in the print database (one made by the host from this schema), per print
-- connection (ConnId) and print line (ID):
-- the document's load carriers (LadungstraegerPrintHelper).
CREATE TABLE abaTblPrintLadungstraeger (
    ID int NULL,
    ConnId int NULL,
    DruckIndex int NULL,
    BelID int NULL,
    Ladungstraeger varchar(50) NULL,
    Verursacher int NULL,
    LadungstraegerBezeichnung varchar(80) NULL,
    VerursacherBezeichnung varchar(50) NULL,
    Anzahl int NULL,
    Breite decimal(19,6) NULL,
    Gewicht decimal(19,6) NULL,
    Hoehe decimal(19,6) NULL,
    Lademeter decimal(19,6) NULL,
    Laenge decimal(19,6) NULL,
    Artikelnummer varchar(50) NULL,
    Matchcode varchar(50) NULL
)
GO
