-- Tables of the packaging regulation (104 belnetor.Sage100.Wawi.VerpackVerordnung): the columns of the item classes the code reads and writes.
-- EntsorgerItem
CREATE TABLE abaVerpackVerordnungEntsorger (
    Mandant smallint NULL,
    Entsorger nvarchar(255) NULL,
    Bezeichnung nvarchar(255) NULL,
    Kommentar nvarchar(255) NULL,
    Aktiv smallint NULL
);
GO
-- EntsorgerInhaltsstoffItem
CREATE TABLE abaVerpackVerordnungEntsorgerInhaltsstoffe (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Entsorger nvarchar(255) NULL,
    Inhaltsstoff nvarchar(255) NULL,
    GueltigVon datetime NULL,
    GueltigBis datetime NULL,
    Preis decimal(28,8) NULL
);
GO
-- EntsorgerKtoItem
CREATE TABLE abaVerpackVerordnungEntsorgerKto (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Entsorger nvarchar(255) NULL,
    Kto nvarchar(255) NULL,
    Artikelnummer nvarchar(255) NULL,
    AuspraegungID int NULL,
    GueltigVon datetime NULL,
    GueltigBis datetime NULL
);
GO
-- InhaltsstoffArtikelItem
CREATE TABLE abaVerpackVerordnungInhaltsstoffeArtikel (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Artikelnummer nvarchar(255) NULL,
    AuspraegungID int NULL,
    Inhaltsstoff nvarchar(255) NULL,
    GueltigVon datetime NULL,
    GueltigBis datetime NULL,
    MengeInGramm decimal(28,8) NULL,
    Vererbung smallint NULL
);
GO
-- InhaltsstoffItem
CREATE TABLE abaVerpackVerordnungInhaltsstoffe (
    Mandant smallint NULL,
    Inhaltsstoff nvarchar(255) NULL,
    Bezeichnung nvarchar(255) NULL,
    Gruppe nvarchar(255) NULL,
    Kommentar nvarchar(255) NULL,
    Aktiv smallint NULL
);
GO
-- InhaltsstoffGruppeItem
CREATE TABLE abaVerpackVerordnungInhaltsstoffeGruppen (
    Mandant smallint NULL,
    Gruppe nvarchar(255) NULL,
    Bezeichnung nvarchar(255) NULL,
    Kommentar nvarchar(255) NULL,
    Aktiv smallint NULL
);
GO
-- InhaltsstoffLandItem
CREATE TABLE abaVerpackVerordnungInhaltsstoffeLaender (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Inhaltsstoff nvarchar(255) NULL,
    Land nvarchar(255) NULL,
    GueltigVon datetime NULL,
    GueltigBis datetime NULL,
    StatistikMode int NULL
);
GO
-- VerpackVerordnungAusfuehrungzeitenItem
CREATE TABLE abaVerpackVerordnungAusfuehrungsZeiten (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Bezeichnung nvarchar(255) NULL,
    StartZeit datetime NULL,
    EndeZeit datetime NULL,
    DauerStd decimal(28,8) NULL,
    DauerMin decimal(28,8) NULL,
    DauerSec decimal(28,8) NULL,
    Memo nvarchar(255) NULL,
    Fehlertext nvarchar(255) NULL
);
GO
-- VerpackVerordnungGruppeArtikelItem
CREATE TABLE abaVerpackVerordnungGruppenArtikel (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Gruppe nvarchar(255) NULL,
    Artikelnummer nvarchar(255) NULL,
    AuspraegungID int NULL,
    GueltigVon datetime NULL,
    GueltigBis datetime NULL,
    Vererbung smallint NULL
);
GO
-- VerpackVerordnungGruppeItem
CREATE TABLE abaVerpackVerordnungGruppen (
    Mandant smallint NULL,
    Gruppe nvarchar(255) NULL,
    Bezeichnung nvarchar(255) NULL,
    Kommentar nvarchar(255) NULL,
    Aktiv smallint NULL
);
GO
-- VerpackVerordnungGruppeInhaltsstoffItem
CREATE TABLE abaVerpackVerordnungGruppenInhaltsstoffe (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Gruppe nvarchar(255) NULL,
    Inhaltsstoff nvarchar(255) NULL,
    GueltigVon datetime NULL,
    GueltigBis datetime NULL,
    MengeInGramm decimal(28,8) NULL
);
GO
-- VerpackVerordnungHistorieItem
CREATE TABLE abaVerpackVerordnungHistorie (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Erfassungsart smallint NULL,
    Periode int NULL,
    Artikelnummer nvarchar(255) NULL,
    AuspraegungID int NULL,
    Charge nvarchar(255) NULL,
    MengeBasis decimal(28,8) NULL,
    GesamtpreisInternEW decimal(28,8) NULL
);
GO
-- VerpackVerordnungHistorieEntsorgerItem
CREATE TABLE abaVerpackVerordnungHistorieEntsorger (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    HistorieID int NULL,
    Entsorger nvarchar(255) NULL,
    Lieferdatum datetime NULL,
    MengeBasis decimal(28,8) NULL,
    GesamtpreisInternEW decimal(28,8) NULL
);
GO
-- VerpackVerordnungHistorieInhaltsstoffeItem
CREATE TABLE abaVerpackVerordnungHistorieInhaltsstoffe (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    HistorieID int NULL,
    Inhaltsstoff nvarchar(255) NULL,
    MengeInGramm decimal(28,8) NULL,
    HerkunftArtikelnummer nvarchar(255) NULL,
    HerkunftAuspraegungID int NULL,
    HerkunftEinsatzmenge decimal(28,8) NULL,
    HerkunftEinsatzmengeTyp int NULL,
    RessourceMenge decimal(28,8) NULL,
    WareneinsatzMenge decimal(28,8) NULL
);
GO
-- VerpackVerordnungHistorieInhaltsstoffeLandItem
CREATE TABLE abaVerpackVerordnungHistorieInhaltsstoffeLaender (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    HistorieID int NULL,
    InhaltsstoffID int NULL,
    Land nvarchar(255) NULL,
    StatistikMode int NULL
);
GO
-- VerpackVerordnungHistorieKtoItem
CREATE TABLE abaVerpackVerordnungHistorieKto (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    HistorieID int NULL,
    Kto nvarchar(255) NULL,
    A0Land nvarchar(255) NULL,
    A1Land nvarchar(255) NULL,
    MengeBasis decimal(28,8) NULL,
    GesamtpreisInternEW decimal(28,8) NULL
);
GO
-- VerpackVerordnungRecalcItem
CREATE TABLE abaVerpackVerordnungRecalc (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Erfassungsart smallint NULL,
    Periode int NULL,
    Artikelnummer nvarchar(255) NULL,
    AuspraegungID int NULL,
    Charge nvarchar(255) NULL,
    ErstelltAm datetime NULL,
    VerarbeitetStatus smallint NULL,
    Fehlertext nvarchar(255) NULL,
    Warnung nvarchar(255) NULL,
    HistorieID int NULL,
    Kto nvarchar(255) NULL,
    A0Land nvarchar(255) NULL,
    A1Land nvarchar(255) NULL,
    Entsorger nvarchar(255) NULL,
    Liefertermin datetime NULL,
    Menge decimal(28,8) NULL,
    GesamtpreisInternEW decimal(28,8) NULL
);
GO
-- Batch input chain that 104's RessourcenHelper reads without arguments: 025's abaRvbWareneinsatzChargenIn with every
-- product of every company as a first level
CREATE VIEW abaRvbWareneinsatzChargenIn AS SELECT * FROM abaRvbWareneinsatzChargenIn(NULL, NULL, 0)
GO
-- Resources of an article over all bill-of-material levels (a view on the ERP side; here the columns 104 reads)
CREATE TABLE abaVwVerpackungsverordnungRessourcenRekursiv (
    Mandant smallint NULL,
    KeyValueArtikelnummer nvarchar(255) NULL,
    KeyValueAuspraegungID int NULL,
    Ressourcenummer nvarchar(255) NULL,
    AuspraegungID int NULL,
    EinsatzMenge decimal(28,12) NULL
);
GO
