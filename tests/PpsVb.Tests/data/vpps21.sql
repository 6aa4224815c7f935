-- Company 1 for the PPS jobs VPPS-01 … 06 (021), after vpal-1.sql, vpal-12.sql and ../RueckmeldungEngine.Tests/data/vpps10.sql (FA 1001: 10 x P-100
-- from 2 x M-200 each on bin HL-01, operation MONT at AP1; FA 1002 released).
-- the feedback user field "readjustment" (GesamtFmRetrograd counts readjusted quantities)
-- M-200 is booked retrograde
UPDATE ELBELORArtikel SET USER_RetrogradBuchen = -1 WHERE Mandant = 1 AND Artikelnummer = 'M-200'
GO
-- VPPS-01: FA 1001 has 10 pieces made (reported per operation), not yet completed
UPDATE ELBELORPpsFaBelege SET Istmenge = 10, IstBegonnen = -1 WHERE Mandant = 1 AND BelID = 1001
GO
UPDATE ELBELORPpsFaBelege SET USER_Sperrstatus = 1 WHERE Mandant = 1 AND BelID = 1002
GO
-- vpps10.sql clears the company's bin stock: pallet 1001's 40 pieces on bin 1001 (vpal-1.sql) stand again
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) SELECT 1, 1001, 1001, 'PA-100', 0, 40 WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND BestandsID = 1001)
GO
UPDATE ELBELORArtikel SET USER_IstPalettenArtikel = -1 WHERE Mandant = 1 AND Artikelnummer = 'M-200'
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht, Herstellungsdatum) VALUES (1, 1101, 2026, 1101, -1, 1, 3, -1, 0, '2026-12-17 15:00:00')
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit) VALUES (1, 1101, 2026, 1, 'M-200', 0, 'Material', 50, 0, 50, 'Stk', 'Stk')
GO
-- the production takes its material from pallets (property 250203959, 2 = FIFO)
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) SELECT 250203959, 0, 1, 'Paletten Entnahme', '2', '*' WHERE NOT EXISTS (SELECT 1 FROM ELBELORMandanten WHERE Eigenschaft = 250203959 AND Mandant = 1)
GO
UPDATE ELBELORArtikel SET USER_PpsTerminierungPufferzeitVor = 1, USER_PpsTerminierungPufferzeitNach = 1, USER_PpsWiederbeschaffungszeit = 2 WHERE Mandant = 1 AND Artikelnummer = 'P-100'
GO
