-- 021 (BasicFunctions, SqlPps, GesamtFmRetrograd; 015 fills it): the storage places a production order line takes its
-- material from, in order (PlatzIndex), and whether a place is used up (LagerplatzLeer -1).
CREATE TABLE abaPpsFaBelegePositionenLager (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NOT NULL,
    PlatzIndex int NOT NULL,
    PlatzID int NULL,
    LagerplatzLeer smallint NULL,
    PRIMARY KEY (Mandant, BelID, BelPosID, PlatzIndex)
)
GO
