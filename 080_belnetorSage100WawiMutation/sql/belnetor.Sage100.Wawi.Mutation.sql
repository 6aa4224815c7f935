-- Tables of belnetor.Sage100.Wawi.Mutation (080): the logged tables and columns, the change log, the trigger messages
GO
CREATE TABLE abaMutTabellen (
    Mandant smallint NOT NULL,
    Tabelle varchar(128) NOT NULL,
    MitInsert smallint NULL,
    MitUpdate smallint NULL,
    MitDelete smallint NULL,
    IstObligatorisch smallint NULL,
    Aktiv smallint NULL,
    PRIMARY KEY (Mandant, Tabelle)
)
GO
CREATE TABLE abaMutTabellenSpalten (
    Mandant smallint NOT NULL,
    Tabelle varchar(128) NOT NULL,
    Spalte varchar(128) NOT NULL,
    IstKeyField smallint NULL,
    IstZusatzKeyField smallint NULL,
    IstAusschluss smallint NULL,
    PRIMARY KEY (Mandant, Tabelle, Spalte)
)
GO
CREATE TABLE abaMutProtokoll (
    Mandant smallint NOT NULL,
    AenderungsID int NOT NULL,
    Aktion varchar(50) NULL,
    Datum datetime NULL,
    Benutzer varchar(128) NULL,
    Tabelle varchar(128) NULL,
    PRIMARY KEY (Mandant, AenderungsID)
)
GO
CREATE TABLE abaMutProtokollDetails (
    Mandant smallint NOT NULL,
    AenderungsID int NOT NULL,
    Spalte varchar(128) NOT NULL,
    WertAlt varchar(255) NULL,
    WertNeu varchar(255) NULL,
    PRIMARY KEY (Mandant, AenderungsID, Spalte)
)
GO
CREATE TABLE abaMutProtokollPKey (
    Mandant smallint NOT NULL,
    AenderungsID int NOT NULL,
    Spalte varchar(128) NOT NULL,
    Datentyp int NULL,
    DatentypName varchar(128) NULL,
    DatentypLaenge int NULL,
    Wert varchar(255) NULL,
    IstZusatzKeyField smallint NULL,
    PRIMARY KEY (Mandant, AenderungsID, Spalte)
)
GO
CREATE TABLE abaMutProtokollTrigger (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Tabelle varchar(128) NULL,
    Meldung varchar(255) NULL,
    Datum datetime NULL,
    IstBestaetigt smallint NULL,
    BenutzerBestaetigt varchar(128) NULL,
    DatumBestaetigt datetime NULL
)
GO
