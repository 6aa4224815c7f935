-- Tables of the rough production plan (belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan): the columns the code reads.
GO
CREATE TABLE abaPpsGrobplanKonfigurationAnzeige (
    Mandant smallint NOT NULL,
    UserName varchar(255) NOT NULL,
    Arbeitsplatznummer varchar(255) NOT NULL,
    Verpackungslinie varchar(255) NULL,
    AnzeigeGrobplan smallint NOT NULL DEFAULT 0,
    AnzeigeGrundproduktion smallint NOT NULL DEFAULT 0,
    PRIMARY KEY (Mandant, UserName, Arbeitsplatznummer)
)
GO
