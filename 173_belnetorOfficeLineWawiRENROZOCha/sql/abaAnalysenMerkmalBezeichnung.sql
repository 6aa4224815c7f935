-- Names of an analysis characteristic per language (173 abaAnalysenMerkmal.Load reads them into Bezeichnungen, Delete
-- removes them with the characteristic).
CREATE TABLE abaAnalysenMerkmalBezeichnung (
    Mandant smallint NOT NULL,
    MerkmalID int NOT NULL,
    Sprache varchar(10) NOT NULL,
    Bezeichnung varchar(255) NULL,
    PRIMARY KEY (Mandant, MerkmalID, Sprache)
)
GO
