-- Company 1 for the PPS jobs VPPS-01 … 06 (021), after vpal-1.sql, vpal-12.sql and ../RueckmeldungEngine.Tests/data/vpps10.sql (FA 1001: 10 x P-100
-- from 2 x M-200 each on bin HL-01, operation MONT at AP1; FA 1002 released).
-- the feedback user field "readjustment" (GesamtFmRetrograd counts readjusted quantities)
IF COL_LENGTH('abaPpsRueckmeldungenUserFields', 'USER_Nachstellung') IS NULL BEGIN ALTER TABLE abaPpsRueckmeldungenUserFields ADD USER_Nachstellung smallint NULL END
GO
IF COL_LENGTH('abaPpsRueckmeldungenUserFields', 'USER_IstVerwendetInGesamtFM') IS NULL BEGIN ALTER TABLE abaPpsRueckmeldungenUserFields ADD USER_IstVerwendetInGesamtFM smallint NULL END
GO
-- the production order's user field: the quantity already reported by total completions
IF COL_LENGTH('ELBELORPpsFaBelege', 'USER_IstMengeGesamtFM') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelege ADD USER_IstMengeGesamtFM decimal(21,8) NULL END
GO
-- the article field "book retrograde" (material taken with the completion)
IF COL_LENGTH('ELBELORArtikel', 'USER_RetrogradBuchen') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_RetrogradBuchen smallint NULL END
GO
-- the production order lines' fields that keep the quantities a retrograde completion zeroes (restored afterwards)
IF COL_LENGTH('ELBELORPpsFaBelegePositionen', 'USER_RetrogradSollMengeAlt') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelegePositionen ADD USER_RetrogradSollMengeAlt decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORPpsFaBelegePositionen', 'USER_RetrogradFertMengeAlt') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelegePositionen ADD USER_RetrogradFertMengeAlt decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORPpsFaBelegePositionen', 'USER_RetrogradMengeAlt') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelegePositionen ADD USER_RetrogradMengeAlt decimal(21,8) NULL END
GO
-- M-200 is booked retrograde
UPDATE ELBELORArtikel SET USER_RetrogradBuchen = -1 WHERE Mandant = 1 AND Artikelnummer = 'M-200'
GO
-- VPPS-01: FA 1001 has 10 pieces made (reported per operation), not yet completed
UPDATE ELBELORPpsFaBelege SET Istmenge = 10, IstBegonnen = -1 WHERE Mandant = 1 AND BelID = 1001
GO
-- VPPS-06: the production orders' lock status; FA 1002 is locked
IF COL_LENGTH('ELBELORPpsFaBelege', 'USER_Sperrstatus') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelege ADD USER_Sperrstatus smallint NULL END
GO
UPDATE ELBELORPpsFaBelege SET USER_Sperrstatus = 1 WHERE Mandant = 1 AND BelID = 1002
GO
-- vpps10.sql clears the company's bin stock: pallet 1001's 40 pieces on bin 1001 (vpal-1.sql) stand again
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) SELECT 1, 1001, 1001, 'PA-100', 0, 40 WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND BestandsID = 1001)
GO
-- VPAL-18: M-200 is kept on pallets: pallet 1101 (2026) holds 50 pieces on bin HL-01 (1)
IF COL_LENGTH('ELBELORArtikel', 'USER_IstPalettenArtikel') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_IstPalettenArtikel smallint NULL END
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
-- VPPS-03: the production order's quantity before a split (FertigungsauftragSplitter)
IF COL_LENGTH('ELBELORPpsFaBelege', 'USER_FertigungsmengeAlt') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelege ADD USER_FertigungsmengeAlt decimal(21,8) NULL END
GO
-- VPPS-04: the article's scheduling times (days): P-100 needs 2 days with 1 day buffer before and after; the order keeps its
-- start and end including the buffers
IF COL_LENGTH('ELBELORArtikel', 'USER_PpsTerminierungPufferzeitVor') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PpsTerminierungPufferzeitVor smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PpsTerminierungPufferzeitNach') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PpsTerminierungPufferzeitNach smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PpsWiederbeschaffungszeit') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PpsWiederbeschaffungszeit smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PpsWiederbeschaffungszeitProMenge') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PpsWiederbeschaffungszeitProMenge decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PpsTerminierungsAnsatzWiederbeschaffungszeit') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PpsTerminierungsAnsatzWiederbeschaffungszeit smallint NULL END
GO
UPDATE ELBELORArtikel SET USER_PpsTerminierungPufferzeitVor = 1, USER_PpsTerminierungPufferzeitNach = 1, USER_PpsWiederbeschaffungszeit = 2 WHERE Mandant = 1 AND Artikelnummer = 'P-100'
GO
IF COL_LENGTH('ELBELORPpsFaBelege', 'USER_SollendterminInklPuffer') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelege ADD USER_SollendterminInklPuffer datetime NULL END
GO
IF COL_LENGTH('ELBELORPpsFaBelege', 'USER_SollstartterminInklPuffer') IS NULL BEGIN ALTER TABLE ELBELORPpsFaBelege ADD USER_SollstartterminInklPuffer datetime NULL END
GO
