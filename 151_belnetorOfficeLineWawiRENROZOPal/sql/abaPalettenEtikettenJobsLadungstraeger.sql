-- Load carrier and layer separator rows of a pallet label job (151 EtikettenJobDataProvider): Typ 0 carrier, 1 separator.
CREATE TABLE abaPalettenEtikettenJobsLadungstraeger (
    Mandant smallint NOT NULL,
    PalettenJob int NOT NULL,
    Ladungstraeger varchar(255) NOT NULL,
    Typ smallint NOT NULL,
    AnzahlFaktor int NULL,
    Berechnungsart smallint NULL,
    PRIMARY KEY (Mandant, PalettenJob, Ladungstraeger, Typ)
)
GO
