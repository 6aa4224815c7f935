-- Print table of the print add-ins (140) in the print database (one made by the host from this schema), per print
-- connection (ConnId) and print line (ID):
-- the positions of a printed pallet (PrintPreparationHelper).
CREATE TABLE abaTblPrintPositionPalettenPos (
    ID int NULL,
    ConnId int NULL,
    DruckIndex int NULL,
    Versandeinheit varchar(50) NULL,
    BelegJahr smallint NULL,
    StID smallint NULL,
    ReferenzStID smallint NULL,
    Stuecklistentyp smallint NULL,
    StuecklistenAndruck smallint NULL,
    Artikelnummer varchar(50) NULL,
    AuspraegungID int NULL,
    Bezeichnung1 varchar(80) NULL,
    Bezeichnung2 varchar(80) NULL,
    Menge decimal(19,6) NULL,
    Mengeneinheit varchar(20) NULL,
    Langtext varchar(255) NULL
)
GO
