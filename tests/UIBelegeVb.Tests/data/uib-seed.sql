-- Seed for the document import of 121 (VUI-06, VUI-07): an MDE document type for goods receipts, the import
-- definition "Lieferschein" of the document import (program 52) with its file columns, and the column mapping.
-- Runs on every start of the host runner: each block first removes its rows.
DELETE FROM abaMdeBelegarten WHERE Kennzeichen = 'UIWE'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstEKBeleg, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('UIWE', 'Wareneingang Import', -1, 0, 0, -1, 9, 'ELS', 1, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildAbfBelege')
GO
DELETE FROM abaUAIImportDefinition WHERE Mandant = 1 AND ProgrammID = 52 AND Importdefinition = 'Lieferschein'
GO
INSERT INTO abaUAIImportDefinition (Mandant, ProgrammID, Importdefinition, Spaltentitel, Spaltentrennzeichen, Textbegrenzungszeichen, Dezimaltrennzeichen, Format, Oem2Ansi, Utf8ToAnsi, MdeBelegArtPositive, MdeBelegArtNegative, MdeBelegArtUmbuchung, Optionen)
VALUES (1, 52, 'Lieferschein', -1, 59, 34, ',', 0, 0, 0, 'UIWE', '', '', '')
GO
DELETE FROM abaUAIImportDefinitionSpalten WHERE Mandant = 1 AND ProgrammID = 52 AND Importdefinition = 'Lieferschein'
GO
INSERT INTO abaUAIImportDefinitionSpalten (Mandant, ProgrammID, Importdefinition, Spalte, Fieldname, Bezeichnung, Datentyp, Laenge, Pflichtfeld, Optionen)
VALUES (1, 52, 'Lieferschein', 1, 'Empfaenger', 'Lieferant', 8, 20, -1, '')
GO
INSERT INTO abaUAIImportDefinitionSpalten (Mandant, ProgrammID, Importdefinition, Spalte, Fieldname, Bezeichnung, Datentyp, Laenge, Pflichtfeld, Optionen)
VALUES (1, 52, 'Lieferschein', 2, 'Referenznummer', 'Lieferschein-Nr.', 8, 50, -1, '')
GO
INSERT INTO abaUAIImportDefinitionSpalten (Mandant, ProgrammID, Importdefinition, Spalte, Fieldname, Bezeichnung, Datentyp, Laenge, Pflichtfeld, Optionen)
VALUES (1, 52, 'Lieferschein', 3, 'Artikelnummer', 'Artikel', 8, 50, -1, '')
GO
INSERT INTO abaUAIImportDefinitionSpalten (Mandant, ProgrammID, Importdefinition, Spalte, Fieldname, Bezeichnung, Datentyp, Laenge, Pflichtfeld, Optionen)
VALUES (1, 52, 'Lieferschein', 4, 'Menge', 'Menge', 14, 18, -1, '')
GO
INSERT INTO abaUAIImportDefinitionSpalten (Mandant, ProgrammID, Importdefinition, Spalte, Fieldname, Bezeichnung, Datentyp, Laenge, Pflichtfeld, Optionen)
VALUES (1, 52, 'Lieferschein', 5, 'Charge', 'Charge', 8, 50, 0, '')
GO
DELETE FROM abaUIBelegeMapping WHERE Mandant = 1
GO
INSERT INTO abaUIBelegeMapping (Mandant, ImportSpalte, ZielKlasse, ZielFeld, Beschreibung, Sichtbar, Pflichtfeld, AlternativFelder, Optionen)
VALUES (1, 'Empfaenger', 'MdeBeleg', 'Empfaenger', 'Lieferant', -1, -1, '', '')
GO
INSERT INTO abaUIBelegeMapping (Mandant, ImportSpalte, ZielKlasse, ZielFeld, Beschreibung, Sichtbar, Pflichtfeld, AlternativFelder, Optionen)
VALUES (1, 'Referenznummer', 'Beleg', 'Referenznummer', 'Lieferschein-Nr.', -1, 0, '', '')
GO
INSERT INTO abaUIBelegeMapping (Mandant, ImportSpalte, ZielKlasse, ZielFeld, Beschreibung, Sichtbar, Pflichtfeld, AlternativFelder, Optionen)
VALUES (1, 'Artikelnummer', 'MdeBelegPosition', '<Code>', 'Artikel', -1, -1, '', 'Artikelnummer')
GO
INSERT INTO abaUIBelegeMapping (Mandant, ImportSpalte, ZielKlasse, ZielFeld, Beschreibung, Sichtbar, Pflichtfeld, AlternativFelder, Optionen)
VALUES (1, 'Menge', 'MdeBelegPosition', 'Menge', 'Menge', -1, -1, '', '')
GO
INSERT INTO abaUIBelegeMapping (Mandant, ImportSpalte, ZielKlasse, ZielFeld, Beschreibung, Sichtbar, Pflichtfeld, AlternativFelder, Optionen)
VALUES (1, 'Charge', 'MdeBelegPosition', '<Code>', 'Charge', -1, 0, '', 'Charge')
GO
