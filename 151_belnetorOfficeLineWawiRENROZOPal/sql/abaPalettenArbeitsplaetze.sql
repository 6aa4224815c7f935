-- Work places of the pallet labelling without PPS (151 ApplicatorJob.mbArbeitsplatzFertigscannen, 095
-- ArbeitsplatzData.ArbeitsplatzFertigscannen): with company property 250203929 = 4 a work place's USER_PalettenScannen
-- says whether its pallets count as scanned (1, 3) or not (0) when they are imported.
CREATE TABLE abaPalettenArbeitsplaetze (
    Mandant smallint NOT NULL,
    Arbeitsplatznummer varchar(255) NOT NULL,
    USER_PalettenScannen smallint NULL,
    PRIMARY KEY (Mandant, Arbeitsplatznummer)
)
GO
