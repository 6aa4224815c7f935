-- User fields of production feedback entries (RueckmeldungUserFieldsData): one row per feedback and batch; the
-- user-defined fields are USER_ columns added by the installation.
CREATE TABLE abaPpsRueckmeldungenUserFields (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    BatchID int NOT NULL,
    PRIMARY KEY (Mandant, RueckmeldungID, BatchID)
)
GO
