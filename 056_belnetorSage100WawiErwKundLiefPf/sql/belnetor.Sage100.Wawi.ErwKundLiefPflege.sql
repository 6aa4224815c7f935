-- Extended customer/supplier maintenance (056/059/137): account-article rules, their modes and rights, the rule
-- results of a capture, account text blocks, proofs of arrival, supplier order units.
CREATE TABLE abaKontoArtikel (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    KtoArt varchar(1) NULL,
    Landgruppe int NULL,
    Land varchar(10) NULL,
    KtoGruppe varchar(50) NULL,
    Kto varchar(50) NULL,
    ArtikelgruppeVon varchar(50) NULL,
    ArtikelgruppeBis varchar(50) NULL,
    Artikelnummer varchar(50) NULL,
    AuspraegungId int NULL,
    Modus smallint NOT NULL DEFAULT 0,
    MeldungModus smallint NULL,
    MeldungEmailAdresse varchar(255) NULL,
    DatumVon datetime NULL,
    DatumBis datetime NULL,
    Unbefristet smallint NULL,
    Registriernummer varchar(50) NULL,
    LiefermengeMaximal decimal(21,8) NULL,
    Kommentar varchar(2000) NULL,
    Aktiv smallint NOT NULL DEFAULT 0,
    Selektivitaet int NOT NULL DEFAULT 0,
    [Timestamp] rowversion NULL
)
GO
CREATE TABLE abaKontoArtikelModus (
    Mandant smallint NOT NULL,
    Modus smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    ErfassungZulaessig smallint NOT NULL DEFAULT 0,
    ModusZulaessig smallint NULL,
    MitBerechtigungen smallint NOT NULL DEFAULT 0,
    Aktiv smallint NOT NULL DEFAULT 0,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Modus)
)
GO
CREATE TABLE abaKontoArtikelModusRechte (
    Mandant smallint NOT NULL,
    Modus smallint NOT NULL,
    BenutzerGruppe varchar(50) NOT NULL,
    Lesen smallint NOT NULL DEFAULT 0,
    Aendern smallint NOT NULL DEFAULT 0,
    Aktiv smallint NOT NULL DEFAULT 0,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Modus, BenutzerGruppe)
)
GO
CREATE TABLE abaTmpBelegeKontoArtikel (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    ErfassungsId int NOT NULL,
    Erfassungsart int NULL,
    IstBeendet smallint NOT NULL DEFAULT 0,
    PositionKey varchar(50) NULL,
    Positionsnummer varchar(50) NULL,
    Artikelnummer varchar(50) NULL,
    AuspraegungId int NULL,
    ArtikelVariante varchar(255) NULL,
    ArtikelMatchcode varchar(255) NULL,
    KontoArtikelIdText varchar(2000) NULL,
    KontoArtikelIdSelected int NULL,
    StatusDatum datetime NULL,
    StatusBearbeiter varchar(50) NULL,
    Selektivitaet int NULL,
    [Timestamp] rowversion NULL
)
GO
CREATE TABLE abaTextbausteineKto (
    Mandant smallint NOT NULL,
    Textbaustein varchar(50) NOT NULL,
    Kto varchar(50) NOT NULL,
    Belegkennzeichen varchar(10) NOT NULL,
    Gruppe varchar(50) NULL,
    Art smallint NULL,
    Prio smallint NULL,
    PRIMARY KEY (Mandant, Textbaustein, Kto, Belegkennzeichen)
)
GO
CREATE TABLE abaGelangensbestaetigung (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Absender varchar(2000) NULL,
    StatusDatum datetime NULL,
    StatusBearbeiter varchar(50) NULL,
    Kto varchar(50) NULL,
    KtoMatchcode varchar(255) NULL,
    Adresse int NULL,
    Anschrift varchar(2000) NULL,
    DatumVon datetime NULL,
    DatumBis datetime NULL,
    [Timestamp] rowversion NULL
)
GO
CREATE TABLE abaGelangensbestaetigungPositionen (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    GelangenId int NOT NULL,
    Mandant smallint NOT NULL,
    RechnungBelId int NULL,
    RechnungBelegart varchar(10) NULL,
    RechnungBelegjahr int NULL,
    RechnungBelegnummer int NULL,
    RechnungBelegnummerFormatiert varchar(50) NULL,
    RechnungWkz varchar(10) NULL,
    RechnungBetrag decimal(21,8) NULL,
    RechnungReferenznummer varchar(50) NULL,
    RechnungBelegdatum datetime NULL,
    LieferscheinBelId int NULL,
    LieferscheinBelegjahr int NULL,
    LieferscheinBelegnummer int NULL,
    LieferscheinBelegnummerFormatiert varchar(50) NULL,
    LieferscheinBelegart varchar(10) NULL,
    LieferscheinBelegdatum datetime NULL,
    Kto varchar(50) NULL,
    KtoMatchcode varchar(255) NULL,
    Artikelnummer varchar(50) NULL,
    Bezeichnung varchar(255) NULL,
    Menge decimal(21,8) NULL,
    Mengeneinheit varchar(50) NULL,
    MengeBasis decimal(21,8) NULL,
    BasisME varchar(50) NULL,
    Chargen varchar(2000) NULL,
    Seriennummern varchar(2000) NULL,
    [Timestamp] rowversion NULL
)
GO
CREATE TABLE abaArtikelLieferantMengeneinheiten (
    Mandant smallint NOT NULL,
    Lieferant varchar(50) NOT NULL,
    Artikelnummer varchar(50) NOT NULL,
    AuspraegungID int NOT NULL,
    Einkaufsmengeneinheit varchar(50) NOT NULL,
    Bestellnummer varchar(50) NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Mindestbestellmenge decimal(21,8) NULL,
    DezimalstellenEK smallint NULL,
    UmrechnungsfaktorEK decimal(21,8) NOT NULL DEFAULT 1,
    UmrechnungsfaktorVPEK decimal(21,8) NULL,
    PreiseinheitEK smallint NULL,
    Einzelpreis decimal(21,8) NULL,
    Rabattsatz decimal(21,8) NULL,
    IstStandard smallint NOT NULL DEFAULT 0,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Lieferant, Artikelnummer, AuspraegungID, Einkaufsmengeneinheit)
)
GO
