-- 046 belnetor.Sage100.Wawi.Artikelschnellerfassung: the history rows of a quick-entry session (ConnID), one per earlier
-- document position, with the quantities entered against them (HistoriePositionen).
CREATE TABLE abaArtikelschnellerfassungHistorie (
    Mandant smallint NOT NULL,
    ConnID int NOT NULL,
    ID int NOT NULL,
    Erfassungsart int NULL,
    BelID int NULL,
    BelPosID int NULL,
    Belegkennzeichen varchar(3) NULL,
    Belegart varchar(50) NULL,
    Belegjahr int NULL,
    Belegnummer int NULL,
    Belegdatum datetime NULL,
    A0Empfaenger varchar(20) NULL,
    A0Matchcode varchar(50) NULL,
    Artikelnummer varchar(50) NULL,
    AuspraegungID int NULL,
    ArtikelMatchcode varchar(50) NULL,
    Bezeichnung1 varchar(255) NULL,
    Menge decimal(21,8) NULL,
    MengeBasis decimal(21,8) NULL,
    Mengeneinheit varchar(10) NULL,
    MengeBasiseinheit varchar(10) NULL,
    Einzelpreis decimal(21,8) NULL,
    MengeEingabe decimal(21,8) NULL,
    MengeVPEingabe decimal(21,8) NULL,
    PRIMARY KEY (Mandant, ConnID, ID)
)
GO
