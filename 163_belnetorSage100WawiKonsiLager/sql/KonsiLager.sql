-- Konsilager (163): consignment settings per account/document type and the Konsi bookings per position.
CREATE TABLE abaKonsiLagerAdresse (
    Mandant smallint NOT NULL,
    Konto varchar(20) NOT NULL,
    Belegart varchar(20) NULL,
    KonsiLagerplatzId int NULL,
    LagerBewegungsart varchar(20) NULL,
    LagerUmbRichtung int NULL,
    Buchungsgrundlage int NULL,
    HandlePaletten smallint NULL
)
GO
CREATE TABLE abaKonsiLagerplatzBuchung (
    Mandant smallint NOT NULL,
    BelPosId int NOT NULL,
    BelPosStId int NOT NULL,
    Erfassungsart int NOT NULL,
    LagerplatzId int NULL,
    BuchungsId int NOT NULL
)
GO
