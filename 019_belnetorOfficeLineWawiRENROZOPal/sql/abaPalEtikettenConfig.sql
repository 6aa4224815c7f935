-- Pallet label settings per article and account ('*' = every account), read and written by EtikettenConfigDataProvider.
CREATE TABLE abaPalEtikettenConfig (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Kto varchar(255) NOT NULL,
    PalettenetikettName varchar(255) NULL,
    PalettenetikettDrucker varchar(255) NULL,
    PalettenetikettAnzahl int NULL,
    EANUnterVP varchar(255) NULL,
    EANHandelseinheit varchar(255) NULL,
    EANPalette varchar(255) NULL,
    NVENummernkreis varchar(255) NULL,
    MengeartHandelseinheit smallint NULL,
    HandelseinheitME varchar(255) NULL,
    MengeartVerbrauchereinheit smallint NULL,
    VerbrauchereinheitME varchar(255) NULL,
    VPVKUmrechnung decimal(21,8) NULL,
    UmrechnungPaletteVerbraucherVP decimal(21,8) NULL,
    CUinVKME decimal(21,8) NULL,
    UmrechnungHandelseinheit decimal(21,8) NULL,
    UmrechnungVerbrauchereinheit float NULL,
    StckLage smallint NULL,
    Lagen smallint NULL,
    PickPlatzID int NULL,
    MehrproduktionZulaessig smallint NULL,
    PreisHandelseinheit1 decimal(21,8) NULL,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID, Kto)
)
GO
-- Load carriers and layer separators of such a setting (as abaArtikelLadungstraeger, per account).
CREATE TABLE abaPalEtikettenConfigLadungstraeger (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Kto varchar(255) NOT NULL,
    Typ smallint NOT NULL,
    Ladungstraeger varchar(255) NOT NULL,
    Anzahl int NULL,
    AnzahlFaktor int NULL,
    Berechnungsart smallint NULL,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID, Kto, Typ, Ladungstraeger)
)
GO
