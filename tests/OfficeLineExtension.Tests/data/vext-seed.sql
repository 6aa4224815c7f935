-- Seed for the Wawi extension jobs (164/169, VEXT-01..03), on top of tests/Telrirel.Tests/data/telrirel-seed.sql:
-- period checks by the company's own period table (option 250204305 = 1), period 12/2026 locked for the Wawi.
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250204305, 0, '*', '1')
GO
UPDATE ELBELORMandantenPerioden SET USER_IstGesperrtWawi = -1 WHERE Mandant = 1 AND PeriodeGesamt = 2026012
GO
-- November 2026, open, for a document outside the locked period (VK BelID 4)
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende, Gesperrt, USER_IstGesperrtWawi) VALUES (1, 2026011, 2026, 11, '2026-11-01', '2026-11-30', 0, 0)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, Bearbeiter, Liefertermin, WKz, SaveStatus, Interessent, Kommissionierungsfreigabe)
VALUES (1, 4, 'VVB', 5002, '2026-11-20', 2026, 2026011, 'D100', 1, 'sa', '2026-11-30', 'EUR', 2, 0, 0)
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 4, 1)
GO
-- remaining quantities on transformed documents (VEXT-03): sales order codes that may precede, codes that are filled
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250204301, 0, '*', 'VVB'), (1, 250204302, 0, '*', 'VVL')
GO
-- an empty delivery note of the order (VK BelID 5) for the transform
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, ReferenzBelID, Bearbeiter, Liefertermin, WKz, SaveStatus, Interessent, Kommissionierungsfreigabe)
VALUES (1, 5, 'VVL', 6002, '2026-12-15', 2026, 2026012, 'D100', 1, 1, 'sa', '2026-12-20', 'EUR', 2, 0, 0)
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 5, 1)
GO
UPDATE ELBELORVKVorgaengePositionen SET GGGeliefert = 30 WHERE Mandant = 1 AND VorPosID = 11
GO
-- a shipping type with its carrier (VEXT-05)
INSERT INTO abaVersandarten (Mandant, Versandart, Versender, Versendungsart, GruppenTyp) VALUES (1, 'SPED', 'D100', 1, 0)
GO
-- a stock-place limit of A-100 (VEXT-04)
INSERT INTO abaLagerplatzBestandsgrenzen (Mandant, Standort, Kommissionierzone, Lagerkennung, PlatzID, Artikelnummer, AuspraegungID, Aktiv, Mindestbestand, MaximalMenge, Gebindefaktor, KommAusVorratAbMenge) VALUES (1, '', '', 'HL', 0, 'A-100', 0, -1, 10, 100, 12, 5)
GO
