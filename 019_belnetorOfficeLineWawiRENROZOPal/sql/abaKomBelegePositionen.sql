-- Pallet positions and serial numbers of a picking document position (abaKomBelegePositionen, 086/sql), written by
-- 019 KomBelegPositionDataProvider.
CREATE TABLE abaKomBelegePositionenPal (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    StID int NOT NULL,
    PRIMARY KEY (Mandant, BelPosID, Versandeinheit, Belegjahr, StID)
)
GO
CREATE TABLE abaKomBelegePositionenSerienNr (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    PRIMARY KEY (Mandant, BelPosID, Seriennummer)
)
GO
