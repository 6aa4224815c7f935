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
    Belegkennzeichen varchar(255) NULL,
    A0AdressNr int NULL,
    A0Anrede varchar(255) NULL,
    A0Name1 varchar(255) NULL,
    A0Name2 varchar(255) NULL,
    A0Zusatz varchar(255) NULL,
    A0EinmalkundeAdrNr int NULL,
    A0Strasse varchar(255) NULL,
    A0Land varchar(255) NULL,
    A0Plz varchar(255) NULL,
    A0Ort varchar(255) NULL,
    Bearbeiter varchar(255) NULL,
    EmpfaengerILN varchar(255) NULL,
    Bestellnummer varchar(255) NULL,
    FaBelID int NULL,
    VerursacherTyp smallint NULL,
    VerursacherID int NULL,
    VerursacherBelegnummer varchar(255) NULL,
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
    PosIndex int NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Chargenpflicht smallint NULL,
    Nachweispflicht smallint NULL,
    Menge decimal(21,8) NULL,
    MengeArt smallint NULL,
    MengeBasis decimal(21,8) NULL,
    Mengeneinheit varchar(255) NULL,
    Langtext varchar(max) NULL,
    PRIMARY KEY (Mandant, BelPosId)
)
GO
CREATE TABLE abaKomBelegePositionenChargen (
    Mandant smallint NOT NULL,
    BelPosId int NOT NULL,
    BelID int NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(21,8) NULL
)
GO
