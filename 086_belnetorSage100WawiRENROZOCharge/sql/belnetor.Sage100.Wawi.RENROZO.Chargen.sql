-- Tables of belnetor.Sage100.Wawi.RENROZO.Chargen (086): picking documents with their lines and the batches picked
-- (KommissionierungData, the picking of a batch in its main container)
GO
CREATE TABLE abaKomBelege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Belegjahr smallint NULL,
    Belegdatum datetime NULL,
    A0Empfaenger varchar(255) NULL,
    A0Matchcode varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO
CREATE TABLE abaKomBelegePositionen (
    Mandant smallint NOT NULL,
    BelPosId int NOT NULL,
    BelID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    MengeBasiseinheit decimal(21,8) NULL,
    MengeBasisNKS smallint NULL,
    PRIMARY KEY (Mandant, BelPosId)
)
GO
CREATE TABLE abaKomBelegePositionenChargen (
    Mandant smallint NOT NULL,
    BelPosId int NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(21,8) NULL
)
GO
