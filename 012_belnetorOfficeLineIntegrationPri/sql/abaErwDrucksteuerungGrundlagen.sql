-- 012 (older print engine, BasicFunctions.ReadDruckGrundlagen for PrintFunctionsAbf.ExportToFile; CORE-54): copies,
-- originals, printer and export file of a print document (Druckbeleg, -1 = every one) per entry kind (Typ), account
-- (Kto), customer group (Kundengruppe), document kind (Belegkennzeichen) and shipping type (Versandart); '*' = any.
CREATE TABLE abaErwDrucksteuerungGrundlagen (
    Mandant smallint NOT NULL,
    Typ smallint NOT NULL,
    Kto varchar(255) NOT NULL,
    Kundengruppe varchar(255) NOT NULL,
    Belegkennzeichen varchar(255) NOT NULL,
    Versandart varchar(255) NOT NULL,
    Druckbeleg smallint NOT NULL,
    AnzahlKopien smallint NULL,
    AnzahlOriginale smallint NULL,
    Drucker varchar(255) NULL,
    Dateiname varchar(255) NULL,
    ExportPfad varchar(255) NULL,
    ExportDateiformat varchar(255) NULL
)
GO
