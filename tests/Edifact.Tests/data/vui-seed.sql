-- VUI-01/02 (023 import definitions and file import): definition ART of the address import (program 79): ';'-separated,
-- '"' text qualifier, a title row; columns Matchcode (text, 20) and Menge (decimal). A staging table of that shape.
DELETE FROM abaUAIImportDefinition WHERE Mandant = 1;
INSERT INTO abaUAIImportDefinition (Mandant, ProgrammID, Importdefinition, Spaltentitel, Spaltentrennzeichen, Textbegrenzungszeichen, Dezimaltrennzeichen, Format, Oem2Ansi, Utf8ToAnsi, MdeBelegArtPositive, MdeBelegArtNegative, MdeBelegArtUmbuchung, Optionen)
VALUES (1, 79, 'ART', -1, 59, 34, ',', 0, 0, 0, '', '', '', '');
DELETE FROM abaUAIImportDefinitionSpalten WHERE Mandant = 1;
INSERT INTO abaUAIImportDefinitionSpalten (Mandant, ProgrammID, Importdefinition, Spalte, Fieldname, Bezeichnung, Datentyp, Laenge, Pflichtfeld, Optionen)
VALUES (1, 79, 'ART', 1, 'Matchcode', 'Matchcode', 8, 20, -1, ''), (1, 79, 'ART', 2, 'Menge', 'Menge', 14, 0, 0, '');
CREATE TABLE abaUITestStaging (Mandant smallint NOT NULL, ImportId int NOT NULL, ID int NOT NULL, ConnID int NULL, ImportDateiName varchar(255) NULL, ImportDatum datetime NULL, Matchcode varchar(20) NULL, Menge decimal(18, 4) NULL);
