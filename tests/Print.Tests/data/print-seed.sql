-- Seed for the print jobs of 035 (CORE-42, CORE-43): a sales document 4711 of type VRE, one print process (TAN 5,
-- type Normal) with a delivery note in two copies, standard for VRE, and the printer of user sa.
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID = 4711
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, A1Name1, Status) VALUES (1, 4711, 'VRE', 'Muster GmbH', 1)
GO
DELETE FROM ELBELORDruckprozesse2
GO
INSERT INTO ELBELORDruckprozesse2 (TAN, Mandant, Typ, Bezeichnung, Variante) VALUES (5, 1, 0, 'Rechnung Standard', NULL)
GO
DELETE FROM ELBELORDruckprozesseBelegarten2
GO
INSERT INTO ELBELORDruckprozesseBelegarten2 (TAN, DruckprozessTAN, Belegkennzeichen, IstStandard) VALUES (1, 5, 'VRE', -1)
GO
DELETE FROM ELBELORDruckprozesseDruckbelege2
GO
INSERT INTO ELBELORDruckprozesseDruckbelege2 (TAN, DruckprozessTAN, Druckindex, Bemerkung, BerichtName, Druckmodus, Warten, Exemplare, IstHauptbeleg, IstErstesExemplarEinOriginal)
VALUES (51, 5, 1, 'Rechnung', 'rptVKRechnung.Sage.Wawi', 1, 0, 2, -1, -1)
GO
DELETE FROM ELBELORDruckprozesseDruckbelegeBenutzer2
GO
INSERT INTO ELBELORDruckprozesseDruckbelegeBenutzer2 (TAN, DruckbelegTAN, UserName, ComputerName, Drucker1, Papierschacht1, MitHintergrundbild, DruckerzuordnungAktiv)
VALUES (1, 51, 'sa', '*', 'Buero-Laser', '1', 0, -1)
GO
DELETE FROM USysMetadataCache
GO
INSERT INTO USysMetadataCache (ResourceType, Name, Language, KeyValue, Title, PartnerId, PackageId) VALUES ('ReportParts', 'rptVKRechnung', 'zzz', 'rptVKRechnung.Sage.Wawi', 'Rechnung', 'Sage', 'Wawi')
GO
-- Stock reports after printing (DruckConfigLager): document 4711 has stock job 77 with one open booking; VRE withdraws stock.
UPDATE ELBELORVKBelege SET LagerJobID = 77 WHERE Mandant = 1 AND BelID = 4711
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VRE'
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, LagerbuchungWirkung) VALUES ('VRE', -1)
GO
DELETE FROM ELBELORLagerplatzbuchungen WHERE Mandant = 1 AND Job = 77
GO
INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Job, Status, Intern) VALUES (1, 9001, 77, 0, 0)
GO
