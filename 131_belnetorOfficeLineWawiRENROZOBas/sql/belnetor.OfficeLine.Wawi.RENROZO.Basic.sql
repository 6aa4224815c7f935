-- Tables of the traceability basics (131) that no other folder holds, with the columns the code uses.
-- Last automatic processing per originator (BasicFunctions.GetDatumPalettenVerarbeitet / SetDatumPalettenVerarbeitet).
CREATE TABLE abaAutoVerarbeitenStatus (
    Mandant smallint NOT NULL,
    Verursacher varchar(255) NOT NULL,
    letzteVerarbeitung datetime NULL,
    PRIMARY KEY (Mandant, Verursacher)
)
GO
