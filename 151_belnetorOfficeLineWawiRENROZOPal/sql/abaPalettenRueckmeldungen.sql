-- Feedbacks recorded per pallet position of a production order (151 PalettenRueckmeldung/-en) until they are booked as
-- production confirmations (RueckmeldungID set), with their batches (Ch) and serial numbers (Sn).
CREATE TABLE abaPalettenRueckmeldungen (
    Mandant smallint NOT NULL,
    PalettenRueckmeldungID int NOT NULL,
    FaBelID int NULL,
    ParentFaBelID int NULL,
    FaBelPosId int NULL,
    RueckmeldungID int NULL,
    Versandeinheit varchar(255) NULL,
    Belegjahr smallint NULL,
    StID int NULL,
    PlatzId int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    MengeLager decimal(21,8) NULL,
    MengeBasis decimal(21,8) NULL,
    Basismengeneinheit varchar(255) NULL,
    Lagermengeneinheit varchar(255) NULL,
    EtikettenJob int NULL,
    PRIMARY KEY (Mandant, PalettenRueckmeldungID)
)
GO
CREATE TABLE abaPalettenRueckmeldungenCh (
    Mandant smallint NOT NULL,
    PalettenRueckmeldungID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(21,8) NULL
)
GO
CREATE TABLE abaPalettenRueckmeldungenSn (
    Mandant smallint NOT NULL,
    PalettenRueckmeldungID int NOT NULL,
    Seriennummer varchar(255) NOT NULL
)
GO
