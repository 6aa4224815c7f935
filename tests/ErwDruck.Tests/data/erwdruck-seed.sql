-- Seed for the extended-print jobs (EDR-01 … EDR-06), on top of tests/Telrirel.Tests/data/telrirel-seed.sql: one print
-- rule (ID 1) for sales order confirmations (VVB) with printer, export to ./edr-export as "AB_{Belegnummer}" (pdf) and
-- e-mail from belege@firma.test (SMTP 127.0.0.1:2525); print process 6 (order confirmation report); customer address 100
-- with e-mail and an e-mail text for all users in German.
DELETE FROM abaErwDrucksteuerung WHERE Mandant = 1
GO
INSERT INTO abaErwDrucksteuerung (Mandant, ID, Bezeichnung, Erfassungsart, Belegkennzeichen, DruckprozessTAN, AnzahlOriginale, AnzahlKopien, Drucker,
    ExportPfad, ExportDateiname, ExportDateiformat, EmailAbsender, EmailSmtpServer, EmailSmtpPort, EmailDateiname, EmailDateiformat)
VALUES (1, 1, 'AB drucken, exportieren, mailen', 4000, 'VVB', 6, 1, 0, 'Buero', 'edr-export', 'AB_{Belegnummer}', 'pdf',
    'belege@firma.test', '127.0.0.1', 2525, 'AB_{Belegnummer}', 'pdf')
GO
DELETE FROM abaErwDrucksteuerungBelege WHERE Mandant = 1
GO
UPDATE ELBELORAdressen SET EMail = 'einkauf@berger.test' WHERE Mandant = 1 AND Adresse = 100
GO
UPDATE ELBELORVKBelege SET A0AdressNr = 100, Sprache = 'D', StatusDatum = '2026-12-01' WHERE Mandant = 1 AND BelID = 1
GO
DELETE FROM ELBELOREmailTexte WHERE Mandant = 1
GO
INSERT INTO ELBELOREmailTexte (Benutzer, Sprache, Belegart, Mandant, EMailBetreff, EMailAnsprache, EMailText, EMailSignatur)
VALUES ('*', 'D', 0, 1, 'Ihre Auftragsbestätigung [Belegnummer]', 'Sehr geehrte Damen und Herren', 'anbei Ihre Auftragsbestätigung [Belegnummer].', 'Firma Test')
GO
DELETE FROM ELBELORDruckprozesse2 WHERE TAN = 6
GO
INSERT INTO ELBELORDruckprozesse2 (TAN, Mandant, Typ, Bezeichnung, Variante) VALUES (6, 1, 0, 'Auftragsbestätigung', NULL)
GO
DELETE FROM ELBELORDruckprozesseDruckbelege2 WHERE DruckprozessTAN = 6
GO
INSERT INTO ELBELORDruckprozesseDruckbelege2 (TAN, DruckprozessTAN, Druckindex, Bemerkung, BerichtName, Druckmodus, Warten, Exemplare, IstHauptbeleg, IstErstesExemplarEinOriginal)
VALUES (61, 6, 1, 'Auftragsbestätigung', 'rptVKAuftragsbestaetigung.Sage.Wawi', 1, 0, 1, -1, -1)
GO
