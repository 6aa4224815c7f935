-- Sales lines of the batch-cost job CHK-03, on top of chk-fa-seed.sql (FA 5002 makes batch P-2 of F-100): delivery note
-- VVL BelID 6, line 601 4 pieces of F-100 from P-2 (internal total 60.00), line 602 5 pieces = 1 of P-2 + 4 of P-1
-- (internal total 75.00); P-1's sales cost price is 8.00.
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, Bearbeiter, WKz, SaveStatus)
VALUES (1, 6, 'VVL', 6006, '2026-12-18', 2026, 2026012, 'D100', 1, 'sa', 'EUR', 2)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis, GesamtpreisInternEW)
VALUES (1, 6, 601, 0, '1', 1, 'F-100', 0, 'Baugruppe F', 'Stk', 4, 4, 15, 60, 60), (1, 6, 602, 0, '2', 1, 'F-100', 0, 'Baugruppe F', 'Stk', 5, 5, 15, 75, 75)
GO
INSERT INTO KHKVKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge, Einzelpreis) VALUES (1, 601, 0, 'P-2', 4, 0), (1, 602, 0, 'P-2', 1, 0), (1, 602, 0, 'P-1', 4, 0)
GO
UPDATE ELBELORChargen SET USER_PreisVK = 8 WHERE Mandant = 1 AND Artikel = 'F-100' AND Charge = 'P-1'
GO
