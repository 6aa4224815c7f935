-- Print table of the print add-ins (140) in the print database (one made by the host from this schema), per print
-- connection (ConnId) and print line (ID):
-- the pallets of a print line (PalettenPrintAddIn, PrintPreparationHelper).
CREATE TABLE abaTblPrintPositionPaletten (
    ID int NULL,
    ConnId int NULL,
    DruckIndex int NULL,
    BelID int NULL,
    BelPosID int NULL,
    BelPosStID int NULL,
    Versandeinheit varchar(50) NULL,
    BelegJahr smallint NULL,
    Palette varchar(50) NULL,
    RFID varchar(50) NULL,
    Langtext varchar(255) NULL,
    Nettogewicht decimal(19,6) NULL,
    Bruttogewicht decimal(19,6) NULL,
    Taragewicht decimal(19,6) NULL,
    LagerplatzID int NULL,
    Lagerkennung varchar(20) NULL
)
GO
