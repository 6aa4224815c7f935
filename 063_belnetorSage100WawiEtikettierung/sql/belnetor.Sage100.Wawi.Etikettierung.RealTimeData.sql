-- 063 (stock labels, ETI-11): the stock rows of a label run per connection (MenuLagerbestandDruckenManager fills them
-- from EtikettendruckLagerbestandItem, marks them for printing and reads them back)
CREATE TABLE tabaEtikettierungLagerbestand (
    ConnID int NOT NULL,
    Id int NULL,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    Matchcode varchar(255) NULL,
    Lagermengeneinheit varchar(255) NULL,
    Chargenpflicht smallint NULL,
    Nachweispflicht smallint NULL,
    Bestand decimal(21,8) NULL,
    Faktor int NULL,
    StandardAnzahl smallint NULL,
    ModeChargeSerienNr smallint NULL,
    ChargeSerienNr varchar(255) NULL,
    Anzahl int NULL,
    IstEtikettDruck smallint NULL
)
GO
