-- Tables of belnetor.OfficeLine.Shared (143)
GO
CREATE TABLE abaProtokoll (
    Mandant smallint NOT NULL,
    ProtokollID int NOT NULL,
    [Index] int NOT NULL,
    [Source] varchar(50) NULL,
    [Key] varchar(50) NULL,
    [Message] varchar(4000) NULL,
    [Level] smallint NULL,
    PRIMARY KEY (Mandant, ProtokollID, [Index])
)
GO
