-- 023 (UI basics): the import definitions of the import screens and their columns.
CREATE TABLE abaUAIImportDefinition (
    Mandant smallint NOT NULL,
    ProgrammID int NOT NULL,
    Importdefinition varchar(50) NOT NULL,
    Spaltentitel smallint NULL,
    Spaltentrennzeichen smallint NULL,
    Textbegrenzungszeichen smallint NULL,
    Dezimaltrennzeichen varchar(1) NULL,
    Format smallint NULL,
    Oem2Ansi smallint NULL,
    Utf8ToAnsi smallint NULL,
    MdeBelegArtPositive varchar(50) NULL,
    MdeBelegArtNegative varchar(50) NULL,
    MdeBelegArtUmbuchung varchar(50) NULL,
    Optionen varchar(max) NULL,
    PRIMARY KEY (Mandant, ProgrammID, Importdefinition)
)
GO
CREATE TABLE abaUAIImportDefinitionSpalten (
    Mandant smallint NOT NULL,
    ProgrammID int NOT NULL,
    Importdefinition varchar(50) NOT NULL,
    Spalte smallint NOT NULL,
    Fieldname varchar(50) NULL,
    Bezeichnung varchar(255) NULL,
    Datentyp smallint NULL,
    Laenge smallint NULL,
    Pflichtfeld smallint NULL,
    Optionen varchar(max) NULL,
    PRIMARY KEY (Mandant, ProgrammID, Importdefinition, Spalte)
)
GO
