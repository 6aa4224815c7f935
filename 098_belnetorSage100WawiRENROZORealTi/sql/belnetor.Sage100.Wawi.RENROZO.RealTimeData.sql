-- Tables of the RENROZO macros (098): transport units (NTE); pallets name theirs in abaPaletten.Transporteinheit
GO
CREATE TABLE abaTransporteinheiten (
    Mandant smallint NOT NULL,
    Transporteinheit varchar(255) NOT NULL,
    GeschlossenDatum datetime NULL,
    GeschlossenGeraet varchar(255) NULL,
    ExportiertDatum datetime NULL,
    ZielLagerplatzID int NULL,
    Kennzeichen varchar(255) NULL,
    Fahrer varchar(255) NULL,
    ErstelltDatum datetime NULL,
    [Timestamp] rowversion,
    PRIMARY KEY (Mandant, Transporteinheit)
)
GO
