-- Target batches of a production order's material position (173: ChargenSql.SollChargenSelect/SaveSollChargenCommand/
-- SollChargenDelete, read by abaSollChargen): the batch and its quantity per position.
CREATE TABLE abaPpsFaBelegePositionenChargen (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(21,8) NULL,
    PRIMARY KEY (Mandant, BelID, BelPosID, Charge)
)
GO
