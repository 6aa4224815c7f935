-- Tables of the MDE pallet postings (078): the collis of the shipping-unit positions of a purchase (EK) or sales (VK)
-- document position, as PalettePosColliData reads and writes them (key Mandant, BelID, BelPosID, BelPosStID, ColliID).
CREATE TABLE abaEKPalettenPosCollis (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NOT NULL,
    BelPosStID int NOT NULL,
    ColliID int NOT NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID int NULL,
    Menge decimal(21,8) NULL,
    GUID uniqueidentifier NULL,
    GRAI varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID, BelPosID, BelPosStID, ColliID)
)
GO
CREATE TABLE abaVKPalettenPosCollis (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NOT NULL,
    BelPosStID int NOT NULL,
    ColliID int NOT NULL,
    Versandeinheit bigint NULL,
    Belegjahr smallint NULL,
    StID int NULL,
    Menge decimal(21,8) NULL,
    GUID uniqueidentifier NULL,
    GRAI varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID, BelPosID, BelPosStID, ColliID)
)
GO
