-- Packages (colli) of a pallet position and their batches, written by 019 SqlPaletten (ColliID from the pallet tan "abaPalettenPosCollis").
CREATE TABLE abaPalettenPosCollis (
    Mandant smallint NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    StID int NOT NULL,
    ColliID int NOT NULL,
    GRAI varchar(255) NULL,
    Menge decimal(21,8) NULL,
    PRIMARY KEY (Mandant, Versandeinheit, Belegjahr, StID, ColliID)
)
GO
CREATE TABLE abaPalettenPosCollisCh (
    Mandant smallint NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    StID int NOT NULL,
    ColliID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(21,8) NULL,
    PRIMARY KEY (Mandant, Versandeinheit, Belegjahr, StID, ColliID, Charge)
)
GO
