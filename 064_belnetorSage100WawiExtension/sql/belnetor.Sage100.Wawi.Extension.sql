-- Tables of belnetor.Sage100.Wawi.Extension (064): stock limits per storage place, period locks per user
GO
CREATE TABLE abaLagerplatzBestandsgrenzen (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Standort varchar(255) NULL,
    Kommissionierzone varchar(255) NULL,
    Lagerkennung varchar(255) NULL,
    PlatzID int NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Aktiv smallint NULL
)
GO
CREATE TABLE abaMandantenPeriodenBenutzer (
    Mandant smallint NOT NULL,
    Jahr smallint NOT NULL,
    Periode smallint NOT NULL,
    Benutzer varchar(128) NOT NULL,
    GesperrtVerkauf smallint NULL,
    GesperrtEinkauf smallint NULL,
    GesperrtLager smallint NULL,
    GesperrtProduktion smallint NULL,
    PRIMARY KEY (Mandant, Jahr, Periode, Benutzer)
)
GO
