-- Print table of the print add-ins (140) in the print database (one made by the host from this schema), per print
-- connection (ConnId) and print line (ID):
-- the batches of a printed package (PrintPreparationHelper).
CREATE TABLE abaTblPrintPositionPalettenPosCollisChargen (
    ID int NULL,
    ConnId int NULL,
    DruckIndex int NULL,
    Versandeinheit varchar(50) NULL,
    BelegJahr smallint NULL,
    StID smallint NULL,
    ColliID int NULL,
    Charge varchar(50) NULL,
    Menge decimal(19,6) NULL,
    ME varchar(20) NULL,
    Verfallsdatum datetime NULL
)
GO
