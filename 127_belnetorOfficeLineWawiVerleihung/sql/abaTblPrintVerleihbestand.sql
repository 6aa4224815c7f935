-- Print table of the rental print add-in (127) in the print database (one made by the host from this schema), per
-- print connection (ConnId) and print line (ID):
-- the customer's rental stock per load carrier (abaAddIn, footer print).
CREATE TABLE abaTblPrintVerleihbestand (
    ID int NULL,
    ConnId int NULL,
    DruckIndex int NULL,
    Artikelnummer varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Ladungstraeger varchar(255) NULL,
    Bezeichnung varchar(255) NULL,
    Bestand decimal(21,8) NULL,
    letzteBewegung datetime NULL
)
GO
