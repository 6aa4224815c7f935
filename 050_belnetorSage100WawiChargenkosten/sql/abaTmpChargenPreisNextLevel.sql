-- Batch costs (050, ChargenpreiseHelper.InInitChargenPreisNextLevel): per print/session connection (ConnID) the batches of
-- the next level: feedback rows of the production orders that consumed (type 6) or produced (type 2) the source batches.
CREATE TABLE abaTmpChargenPreisNextLevel (
    Mandant smallint NOT NULL,
    ArtikelnummerSource varchar(50) NULL,
    AuspraegungIdSource int NULL,
    ConnID int NOT NULL,
    BelID int NULL,
    RueckmeldungTyp smallint NULL,
    Artikelnummer varchar(50) NULL,
    AuspraegungID int NULL,
    Matchcode varchar(255) NULL,
    Artikelgruppe varchar(50) NULL,
    Charge varchar(50) NULL,
    EkPreis decimal(19,6) NULL,
    MaKosten decimal(19,6) NULL,
    ApKosten decimal(19,6) NULL,
    MaKostenGesamt decimal(19,6) NULL,
    ApKostenGesamt decimal(19,6) NULL,
    Menge decimal(19,6) NULL,
    EkPreisGesamt decimal(19,6) NULL
)
GO
