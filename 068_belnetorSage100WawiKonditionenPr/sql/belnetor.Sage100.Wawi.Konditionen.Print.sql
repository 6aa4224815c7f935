-- Conditions print (068): the conditions of a printed sales document per print connection (ConnID) and print line (ID).
CREATE TABLE tAbaPrintKonditionenVK (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NULL,
    InfodruckDatum datetime NULL,
    DruckIndex smallint NULL,
    Ebene smallint NULL,
    BezeichnungGruppe varchar(255) NULL,
    KonditionSatz decimal(19,6) NULL,
    KonditionenBetrag decimal(19,6) NULL,
    StaffelMenge decimal(19,6) NULL
)
GO
