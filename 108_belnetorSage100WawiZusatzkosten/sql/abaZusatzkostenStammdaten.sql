-- Additional costs (108): cost types, areas with their document types, delivery terms and shipping methods, supplier zones
-- with postcode ranges and price lists, accounts and article accounts (the columns the entities of 108 read and write)
CREATE TABLE abaZusatzkostenArten (
    Mandant smallint NULL,
    Kostenart varchar(255) NULL,
    Bezeichnung varchar(255) NULL,
    Umlageverfahren smallint NULL,
    Preisfindung smallint NULL,
    Zuordnungsart smallint NULL,
    Prioritaet smallint NULL,
    MindestgewichtVE decimal(21,8) NULL,
    Sachkonto varchar(255) NULL,
    Gegenkonto varchar(255) NULL,
    MitRueckstellung smallint NULL,
    Artikelnummer varchar(255) NULL,
    ZusatzkostenBereichID int NULL,
    Rechnungskostenart varchar(255) NULL,
    Aktiv smallint NULL,
    Memo varchar(255) NULL
)
GO
CREATE TABLE abaZusatzkostenBereiche (
    ID int NULL,
    Mandant smallint NULL,
    Bereich varchar(255) NULL,
    Bezeichnung varchar(255) NULL,
    Aktiv smallint NULL,
    Memo varchar(255) NULL
)
GO
CREATE TABLE abaZusatzkostenBereicheBelegarten (
    ID int IDENTITY(1,1) NOT NULL,
    Mandant smallint NULL,
    Belegkennzeichen varchar(255) NULL,
    ZusatzkostenBereichID int NULL
)
GO
CREATE TABLE abaZusatzkostenBereicheLieferbedingungen (
    ID int IDENTITY(1,1) NOT NULL,
    Mandant smallint NULL,
    Lieferbedingung varchar(255) NULL,
    ZusatzkostenBereichID int NULL
)
GO
CREATE TABLE abaZusatzkostenBereicheVersandarten (
    ID int NULL,
    Mandant smallint NULL,
    Versandart varchar(255) NULL,
    ZusatzkostenBereichID int NULL
)
GO
CREATE TABLE abaZusatzkostenKreditorZonen (
    ID int NULL,
    Mandant smallint NULL,
    Kreditor varchar(255) NULL,
    Zone varchar(255) NULL,
    Bezeichnung varchar(255) NULL,
    Gruppe varchar(255) NULL,
    Memo varchar(255) NULL
)
GO
CREATE TABLE abaZusatzkostenKreditorZonenPlz (
    ID int NULL,
    Mandant smallint NULL,
    ZonenID int NULL,
    Land varchar(255) NULL,
    PlzVon varchar(255) NULL,
    Memo varchar(255) NULL
)
GO
CREATE TABLE abaZusatzkostenKreditorZonenPreislisten (
    ID int NULL,
    Mandant smallint NULL,
    ZonenID int NULL,
    Bezeichnung varchar(255) NULL,
    Gruppe varchar(255) NULL,
    GueltigVon datetime NULL,
    Preiseinheit smallint NULL,
    Memo varchar(255) NULL
)
GO
CREATE TABLE abaZusatzkostenKreditorZonenPreislistenPos (
    ID int NULL,
    Mandant smallint NULL,
    PreislistenID int NULL,
    Kostenart varchar(255) NULL,
    AbMenge decimal(21,8) NULL,
    Einzelpreis decimal(21,8) NULL
)
GO
CREATE TABLE abaZusatzkostenKonto (
    ID int NULL,
    Mandant smallint NULL,
    Kto varchar(255) NULL,
    KtoGruppe varchar(255) NULL,
    Aktiv smallint NULL,
    Memo varchar(255) NULL
)
GO
CREATE TABLE abaZusatzkostenKontoArtikel (
    ID int NULL,
    Mandant smallint NULL,
    ZusatzkostenKontoID int NULL,
    Artikelnummer varchar(255) NULL,
    Kostenart varchar(255) NULL,
    Kreditor varchar(255) NULL,
    Betrag decimal(21,8) NULL,
    Prozentsatz decimal(21,8) NULL,
    Sachkonto varchar(255) NULL,
    Gegenkonto varchar(255) NULL,
    Aktiv smallint NULL,
    Memo varchar(255) NULL
)
GO
