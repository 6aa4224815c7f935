-- VEXT-03 for purchase documents (on top of vext-seed.sql): purchase order EK BelID 9 (EEB) of process 7 with 48 ordered,
-- 20 delivered, and its empty goods receipt EK BelID 10 (EEW); no sales document has BelID 9
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250204303, 0, '*', 'EEB'), (1, 250204304, 0, '*', 'EEW')
GO
INSERT INTO ELBELOREKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert) VALUES (1, 7, 91, 0, 1, 'A-100', 0, 48, 20)
GO
INSERT INTO ELBELOREKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, ReferenzBelID, Bearbeiter, WKz, SaveStatus)
VALUES (1, 9, 'EEB', 7009, '2026-12-03', 2026, 2026012, 'K200', 7, 0, 'sa', 'EUR', 2),
       (1, 10, 'EEW', 7110, '2026-12-16', 2026, 2026012, 'K200', 7, 9, 'sa', 'EUR', 2)
GO
INSERT INTO ELBELOREKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 9, 7), (1, 10, 7)
GO
INSERT INTO ELBELOREKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis)
VALUES (1, 9, 901, 91, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 48, 48, 0.25, 12)
GO
