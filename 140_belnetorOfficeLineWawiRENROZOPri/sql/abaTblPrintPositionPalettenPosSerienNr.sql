-- Print table of the print add-ins (140) in the print database (one made by the host from this schema), per print
-- connection (ConnId) and print line (ID):
-- the serial numbers of a printed pallet position (PrintPreparationHelper).
CREATE TABLE abaTblPrintPositionPalettenPosSerienNr (
    ID int NULL,
    ConnId int NULL,
    DruckIndex int NULL,
    Versandeinheit varchar(50) NULL,
    BelegJahr smallint NULL,
    StID smallint NULL,
    SerienNr varchar(50) NULL
)
GO
