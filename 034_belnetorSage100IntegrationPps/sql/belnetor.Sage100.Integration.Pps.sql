-- User fields of production feedback entries (RueckmeldungUserFieldsData): one row per feedback and batch; the
-- user-defined fields are its USER_ columns.
CREATE TABLE abaPpsRueckmeldungenUserFields (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    BatchID int NOT NULL,
    USER_ErfassungsTyp smallint NULL,
    USER_IstVerwendetInGesamtFM smallint NULL,
    USER_RueckmeldungArt smallint NULL,
    USER_IstRuesten smallint NULL,
    USER_IstZusatzVerbrauch smallint NULL,
    USER_Nachstellung smallint NULL,
    USER_BatchId int NULL,
    PRIMARY KEY (Mandant, RueckmeldungID, BatchID)
)
GO
