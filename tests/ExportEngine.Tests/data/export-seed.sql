-- VPRT-03 (149): an export definition for the documents of account D10000 and one for all accounts ('*')
DELETE FROM abaExportDefinition WHERE Mandant = 1;
INSERT INTO abaExportDefinition (Mandant, ExportDefinitionId, Caption, DataSourceName, FileName, HasHeader, Separator, Dezimaltrennzeichen, Textbegrenzung, EMailversand)
 VALUES (1, 7, 'Rechnungen Kunde Nord', 'KHKVKBelege', 'nord.csv', -1, ';', ',', '"', 0),
        (1, 8, 'Alle Belege', 'KHKVKBelege', 'alle.csv', 0, ';', ',', '', 0);
DELETE FROM abaExportDefinitionFields WHERE Mandant = 1;
INSERT INTO abaExportDefinitionFields (Mandant, ExportDefinitionId, PositionIndex, Caption, Datatype, FieldName, Format)
 VALUES (1, 7, 1, 'Beleg', 3, 'Belegnummer', NULL), (1, 7, 2, 'Datum', 7, 'Belegdatum', 'dd.MM.yyyy');
DELETE FROM abaExportDefinitionTrigger WHERE Mandant = 1;
INSERT INTO abaExportDefinitionTrigger (Mandant, TriggerType, A0Konto, ExportDefinitionId) VALUES (1, 'Abf', 'D10000', 7), (1, 'Abf', '*', 8);
