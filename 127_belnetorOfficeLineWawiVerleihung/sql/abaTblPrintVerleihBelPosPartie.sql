-- Print table of the rental print add-in (127) in the print database (one made by the host from this schema), per
-- print connection (ConnId) and print line (ID):
-- the lots of a printed rental position (abaAddIn, position print).
CREATE TABLE abaTblPrintVerleihBelPosPartie (
    ID int NULL,
    ConnId int NULL,
    Partie varchar(255) NULL,
    Menge decimal(21,8) NULL,
    ME varchar(255) NULL,
    MengeNKS smallint NULL
)
GO
