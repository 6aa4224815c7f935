-- the scheduled availability tasks (007/103, TASK-13…15), loaded after verf-seed.sql: warehouse 1 counts for availability, 40 pieces of A-100 on stock
INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung, IstSperrlager, USER_VerfuegbarkeitTransportzeit, USER_BeruecksichtigungInVerfuegbarkeit) VALUES ('L1', 1, 'Hauptlager', 0, 0, -1)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, IstGesperrt) VALUES (1, 1, 'L1', 'L1-01', 0)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 1, 1, 'A-100', 0, 40)
GO
-- dates count from the day of the run (today): open orders: 5001 (VorID 1) still owes 10 pieces (position 102, due today+3; position 101 is delivered by 6001),
-- 5002 (VorID 2) 36 pieces due today+4; a purchase order brings 20 on today+10, so A-100 falls short by 6 on
-- today+4. Delivery dates are moved and saved (property 250204132 = 1 Bestaetigt).
INSERT INTO ELBELORVKVorgaenge (Mandant, VorID, Matchcode, Empfaenger, GGErfuellt) VALUES (1, 1, 'Berger', 'D100', 0), (1, 2, 'Berger', 'D100', 0)
GO
INSERT INTO ELBELORVKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert, GGRetour, GGBerechnet)
VALUES (1, 1, 11, -1, 1, 'A-100', 0, 36, 36, 0, 0), (1, 1, 12, 0, 1, 'A-100', 0, 10, 0, 0, 0), (1, 2, 31, 0, 1, 'A-100', 0, 36, 0, 0, 0)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, Bearbeiter, Liefertermin, WKz, SaveStatus, Interessent, Kommissionierungsfreigabe)
VALUES (1, 3, 'VVB', 5002, '2026-12-15', 2026, 2026012, 'D100', 2, 'sa', DATEADD(day, 4, CAST(GETDATE() AS date)), 'EUR', 2, 0, -1)
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 3, 2)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis, Liefertermin)
VALUES (1, 3, 301, 31, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 36, 36, 0.5, 18, DATEADD(day, 4, CAST(GETDATE() AS date)))
GO
UPDATE ELBELORVKBelegePositionen SET Liefertermin = DATEADD(day, 3, CAST(GETDATE() AS date)) WHERE Mandant = 1 AND BelPosID = 102
GO
INSERT INTO ELBELORDispoArtikel (Mandant, Artikelnummer, AuspraegungID, BelPosID, VorPosID, Type, Liefertermin, Menge)
VALUES (1, 'A-100', 0, 102, 12, 0, DATEADD(day, 3, CAST(GETDATE() AS date)), -10), (1, 'A-100', 0, 301, 31, 0, DATEADD(day, 4, CAST(GETDATE() AS date)), -36), (1, 'A-100', 0, 901, 91, 1, DATEADD(day, 10, CAST(GETDATE() AS date)), 20)
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250204132, 0, '*', '1')
GO
-- pre-order 7001 (type VVV, VorID 3, due today-8): 5 pieces of A-100 wait to become an order (VVB)
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, GGBerechnet, GGBerechnetWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe, USER_VerfuegbarkeitVorbestellt)
VALUES ('VVV', 'Vorbestellung', 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, -1)
GO
INSERT INTO ELBELORVKVorgaenge (Mandant, VorID, Matchcode, Empfaenger, GGErfuellt) VALUES (1, 3, 'Berger', 'D100', 0)
GO
INSERT INTO ELBELORVKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert, GGRetour, GGBerechnet)
VALUES (1, 3, 41, 0, 1, 'A-100', 0, 0, 0, 0, 0)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, Bearbeiter, Liefertermin, WKz, SaveStatus, Interessent, Kommissionierungsfreigabe)
VALUES (1, 4, 'VVV', 7001, '2026-12-01', 2026, 2026012, 'D100', 3, 'sa', DATEADD(day, -8, CAST(GETDATE() AS date)), 'EUR', 2, 0, 0)
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 4, 3)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis, Liefertermin)
VALUES (1, 4, 401, 41, '1', 1, 'A-100', 0, 'Schraube M8', 'Stk', 5, 5, 0.5, 2.5, DATEADD(day, -8, CAST(GETDATE() AS date)))
GO
