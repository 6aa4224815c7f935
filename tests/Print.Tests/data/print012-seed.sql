-- Seed for the older print engine of 012 (CORE-54): sales documents 4801 (invoice VFR, saved) and 4802 (VFR, parked), a
-- purchase order 5801 (EBE) linked to production order 1001; print process 7 (VFR, every variant) and 8 (EBE) with their
-- steps and .NET report forms (partner Sage, solution Wawi).
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID IN (4801, 4802)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegjahr, Belegnummer, Belegart, Sprache, Formularvariante, SaveStatus, Status, A1Name1)
VALUES (1, 4801, 'VFR', 2026, 17, 'Rechnung', 'D', 'Std', 2, 0, 'Muster GmbH')
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegjahr, Belegnummer, Belegart, Sprache, Formularvariante, SaveStatus, Status, A1Name1)
VALUES (1, 4802, 'VFR', 2026, 18, 'Rechnung', 'D', 'Std', 1, 0, 'Geparkt AG')
GO
DELETE FROM ELBELOREKBelege WHERE Mandant = 1 AND BelID = 5801
GO
INSERT INTO ELBELOREKBelege (Mandant, BelID, Belegkennzeichen, Belegjahr, Belegnummer, Belegart, Sprache, Formularvariante, SaveStatus, Status, A1Name1)
VALUES (1, 5801, 'EBE', 2026, 5, 'Bestellung', 'D', 'Std', 2, 0, 'Lieferant KG')
GO
DELETE FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID = 1001
GO
INSERT INTO ELBELORPpsFaBelege (Mandant, BelID, IstGedruckt) VALUES (1, 1001, 0)
GO
DELETE FROM KHKPPSFfBestellmengen
GO
INSERT INTO KHKPPSFfBestellmengen (Mandant, BelIdBestellung, BelIdFa) VALUES (1, 5801, 1001)
GO
DELETE FROM ELBELORDruckprozesseBelegarten
GO
INSERT INTO ELBELORDruckprozesseBelegarten (Druckprozess, Typ, Belegkennzeichen, Formularvariante, Standard) VALUES (7, 4000, 'VFR', '*', -1)
GO
INSERT INTO ELBELORDruckprozesseBelegarten (Druckprozess, Typ, Belegkennzeichen, Formularvariante, Standard) VALUES (8, 4100, 'EBE', 'Std', -1)
GO
DELETE FROM ELBELORDruckprozesseDruckbelege
GO
-- process 7: invoice at once (2), delivery note waiting for it (3), a batch-print step (6, skipped by the export)
INSERT INTO ELBELORDruckprozesseDruckbelege (Druckprozess, Typ, Druckbeleg, Druckindex, Warten, Exemplare, Druckmodus) VALUES (7, 4000, 1, 1, 0, 1, 2)
GO
INSERT INTO ELBELORDruckprozesseDruckbelege (Druckprozess, Typ, Druckbeleg, Druckindex, Warten, Exemplare, Druckmodus) VALUES (7, 4000, 2, 2, -1, 2, 3)
GO
INSERT INTO ELBELORDruckprozesseDruckbelege (Druckprozess, Typ, Druckbeleg, Druckindex, Warten, Exemplare, Druckmodus) VALUES (7, 4000, 3, 3, 0, 1, 6)
GO
INSERT INTO ELBELORDruckprozesseDruckbelege (Druckprozess, Typ, Druckbeleg, Druckindex, Warten, Exemplare, Druckmodus) VALUES (8, 4100, 1, 1, 0, 1, 2)
GO
DELETE FROM ELBELORDruckbelege
GO
INSERT INTO ELBELORDruckbelege (Druckbeleg, Typ, Report, PartnerId, LoesungId) VALUES (1, 4000, 'Rechnung', 'Sage', 'Wawi')
GO
INSERT INTO ELBELORDruckbelege (Druckbeleg, Typ, Report, PartnerId, LoesungId) VALUES (2, 4000, 'Lieferschein', 'Sage', 'Wawi')
GO
INSERT INTO ELBELORDruckbelege (Druckbeleg, Typ, Report, PartnerId, LoesungId) VALUES (3, 4000, 'Colli', 'Sage', 'Wawi')
GO
INSERT INTO ELBELORDruckbelege (Druckbeleg, Typ, Report, PartnerId, LoesungId) VALUES (1, 4100, 'Bestellung', 'Sage', 'Wawi')
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VFR'
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_ExportModus) VALUES ('VFR', 'Rechnung', 0)
GO
