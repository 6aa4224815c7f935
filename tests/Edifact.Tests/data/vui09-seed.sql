-- VUI-09 (125 pallet import): definition PAL of the pallet import (program 53): ';'-separated, a title row; columns
-- Versandeinheit, Belegjahr, Artikelnummer, Menge, Charge; no automatic NVE, no mixed pallets, not put into stock.
-- The mapping names each column as a code column of the pallet (NVE, year) or of its position (article, quantity, batch).
DELETE FROM abaUAIImportDefinition WHERE Mandant = 1 AND ProgrammID = 53;
INSERT INTO abaUAIImportDefinition (Mandant, ProgrammID, Importdefinition, Spaltentitel, Spaltentrennzeichen, Textbegrenzungszeichen, Dezimaltrennzeichen, Format, Oem2Ansi, Utf8ToAnsi, MdeBelegArtPositive, MdeBelegArtNegative, MdeBelegArtUmbuchung, Optionen)
VALUES (1, 53, 'PAL', -1, 59, 34, ',', 0, 0, 0, '', '', '', 'AutoNVE:=0;MischpalettenZulaessig:=0;VEInBestandSetzen:=0');
DELETE FROM abaUAIImportDefinitionSpalten WHERE Mandant = 1 AND ProgrammID = 53;
INSERT INTO abaUAIImportDefinitionSpalten (Mandant, ProgrammID, Importdefinition, Spalte, Fieldname, Bezeichnung, Datentyp, Laenge, Pflichtfeld, Optionen)
VALUES (1, 53, 'PAL', 1, 'Versandeinheit', 'NVE', 3, 0, -1, ''), (1, 53, 'PAL', 2, 'Belegjahr', 'Belegjahr', 2, 0, 0, ''),
       (1, 53, 'PAL', 3, 'Artikelnummer', 'Artikel', 8, 50, -1, ''), (1, 53, 'PAL', 4, 'Menge', 'Menge', 14, 0, 0, ''),
       (1, 53, 'PAL', 5, 'Charge', 'Charge', 8, 50, 0, '');
DELETE FROM abaUIPalettenMapping WHERE Mandant = 1;
INSERT INTO abaUIPalettenMapping (Mandant, ImportSpalte, ZielKlasse, ZielFeld, Beschreibung, Sichtbar, Pflichtfeld, AlternativFelder, Optionen)
VALUES (1, 'Versandeinheit', 'Palette', '<Code>', 'NVE', -1, -1, '', 'Versandeinheit'),
       (1, 'Belegjahr', 'Palette', '<Code>', 'Belegjahr', -1, 0, '', 'Belegjahr'),
       (1, 'Artikelnummer', 'PalettePosition', '<Code>', 'Artikel', -1, -1, '', 'Artikelnummer'),
       (1, 'Menge', 'PalettePosition', '<Code>', 'Menge', -1, 0, '', 'Menge'),
       (1, 'Charge', 'PalettePosition', '<Code>', 'Charge', -1, 0, '', 'Charge');
