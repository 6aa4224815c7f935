-- Print table of the print add-ins (140) in the print database (one made by the host from this schema), per print
-- connection (ConnId) and print line (ID):
-- a batch's analysis values (ChargenPrintDataProvider).
CREATE TABLE abaTblPrintChargenAnalysen (
    ID int NULL,
    ConnId int NULL,
    Mandant smallint NULL,
    DruckIndex int NULL,
    BelID int NULL,
    BelPosID int NULL,
    BelPosStID int NULL,
    Artikelnummer varchar(50) NULL,
    Charge varchar(50) NULL,
    AnalysenReferenz varchar(50) NULL,
    AnalysenID int NULL,
    MerkmalID int NULL,
    MerkmalBezeichnung varchar(80) NULL,
    MerkmalGruppe int NULL,
    MerkmalGruppeBezeichnung varchar(80) NULL,
    Istwert varchar(50) NULL,
    Sollwert varchar(50) NULL,
    ToleranzAbsolutMin varchar(50) NULL,
    ToleranzAbsolutMax varchar(50) NULL,
    IstwertOperator varchar(10) NULL,
    IstAusserToleranz smallint NULL,
    Probendatum varchar(50) NULL,
    Bemerkungen varchar(20) NULL,
    Nks smallint NULL,
    Typ smallint NULL,
    Size smallint NULL
)
GO
