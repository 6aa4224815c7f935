-- Seed for the EU proof of arrival (EKL-05), on top of tests/Telrirel.Tests/data/telrirel-seed.sql: the delivery note
-- VVL 6001 (BelID 2) and invoice VVR 8001 (BelID 3, 36 pieces of A-100) to customer D100 went to France; credit note
-- VVG 8101 (BelID 4) cancels 6 of the invoice's 36 pieces (its position refers to position 301).
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, GGBerechnet, GGBerechnetWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe)
VALUES ('VVG', 'Gutschrift', 0, 1, 0, 0, 0, 0, -1, -1, 0, 0, -1)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, ReferenzBelID, Bearbeiter, WKz, SaveStatus)
VALUES (1, 4, 'VVG', 8101, '2026-12-14', 2026, 2026012, 'D100', 1, 3, 'sa', 'EUR', 2)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis)
VALUES (1, 4, 401, 11, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 6, 6, 0.5, 3)
GO
INSERT INTO KHKVKBelegePositionenReferenz (Mandant, BelID, BelPosID, Referenz1) VALUES (1, 4, 401, 301)
GO
UPDATE ELBELORVKBelege SET EULand = 'FR' WHERE Mandant = 1 AND BelID IN (2, 3, 4)
GO
UPDATE ELBELORVKBelegePositionen SET PosType = Positionstyp WHERE Mandant = 1
GO
