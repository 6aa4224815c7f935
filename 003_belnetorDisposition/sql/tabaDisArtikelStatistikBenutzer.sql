-- Per-user totals of the disposition cockpit's working rows (003 TDisArtikelStatistikBenutzerData, updated by 052's
-- DispoCalculator when a row's quantity is recalculated).
CREATE TABLE tabaDisArtikelStatistikBenutzer (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Standort varchar(255) NULL,
    Benutzer varchar(255) NULL,
    Gesamtpreis decimal(21,8) NULL,
    GesamtGewicht decimal(21,8) NULL,
    GesamtVolumen decimal(21,8) NULL,
    GesamtWertMEK decimal(21,8) NULL,
    GesamtWertKEK decimal(21,8) NULL,
    GesamtWertLEK decimal(21,8) NULL,
    IstGeaendert smallint NULL
)
GO
