-- Print table of the print add-ins (140) in the print database (one made by the host from this schema), per print
-- connection (ConnId) and print line (ID):
-- the batches of a printed pallet position (PrintPreparationHelper).
CREATE TABLE abaTblPrintPositionPalettenPosChargen (
    ID int NULL,
    ConnId int NULL,
    DruckIndex int NULL,
    Versandeinheit varchar(50) NULL,
    BelegJahr smallint NULL,
    StID smallint NULL,
    Charge varchar(50) NULL,
    Menge decimal(19,6) NULL
)
GO
