-- AbsatzplanKI (AKI-01..03): two articles of group 10/100/1000 with sales over the last months (VK documents of kind
-- VRE counting for the sales statistics), the user's mail, a calendar and a monthly forecast import for next year.
DELETE FROM ELBELORArtikelgruppen WHERE Mandant = 1 AND Hauptartikelgruppe = '10'
GO
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('S-100', 'S_200')
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen IN ('VRE', 'VAN')
GO
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID IN (501, 502, 503)
GO
DELETE FROM ELBELORVKBelegePositionen WHERE Mandant = 1 AND BelID IN (501, 502, 503)
GO
DELETE FROM abaDisDatum
GO
DELETE FROM abaArtikelPlanVorhersagenImport WHERE Mandant = 1
GO
DELETE FROM abaArtikelPlanVorhersagen WHERE Mandant = 1
GO
UPDATE USysSecurityUser SET EMail = 'sa@example.test', Description = 'Systemverwalter' WHERE UserName = 'sa'
GO
INSERT INTO ELBELORArtikelgruppen (Mandant, Hauptartikelgruppe, VaterArtikelgruppe, Artikelgruppe, Bezeichnung) VALUES (1, '10', '100', '1000', 'Schrauben')
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Artikelgruppe, Hauptartikelgruppe, Vaterartikelgruppe, Basismengeneinheit, Lagerfuehrung, Aktiv) VALUES ('S-100', 1, 'Schraube M6', 'SCHRAUBE M6', '1000', '10', '100', 'Stk', -1, -1)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Artikelgruppe, Hauptartikelgruppe, Vaterartikelgruppe, Basismengeneinheit, Lagerfuehrung, Aktiv) VALUES ('S_200', 1, 'Schraube M8', 'SCHRAUBE; M8', '1000', '10', '100', 'Stk', -1, -1)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, StatistikWirkungUmsatz) VALUES ('VRE', 'Rechnung', 1)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, StatistikWirkungUmsatz) VALUES ('VAN', 'Angebot', 0)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, A0Empfaenger) VALUES (1, 501, 'VRE', 9001, '2026-09-10', 'D10000')
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, A0Empfaenger) VALUES (1, 502, 'VRE', 9002, '2026-10-14', 'D10000')
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, A0Empfaenger) VALUES (1, 503, 'VAN', 9003, '2026-11-03', 'D10000')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, AuspraegungID, Hauptartikelgruppe, Vaterartikelgruppe, Artikelgruppe, Menge, MengeBasis, Liefertermin) VALUES (1, 501, 5011, 'S-100', 0, '10', '100', '1000', 40, 40, '2026-09-10')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, AuspraegungID, Hauptartikelgruppe, Vaterartikelgruppe, Artikelgruppe, Menge, MengeBasis, Liefertermin) VALUES (1, 501, 5012, 'S_200', 0, '10', '100', '1000', 5, 5, '2026-09-11')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, AuspraegungID, Hauptartikelgruppe, Vaterartikelgruppe, Artikelgruppe, Menge, MengeBasis, Liefertermin) VALUES (1, 502, 5021, 'S-100', 0, '10', '100', '1000', 25, 25, '2026-10-14')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, AuspraegungID, Hauptartikelgruppe, Vaterartikelgruppe, Artikelgruppe, Menge, MengeBasis, Liefertermin) VALUES (1, 502, 5022, 'S-100', 0, '10', '100', '1000', 15, 15, '2026-10-20')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, AuspraegungID, Hauptartikelgruppe, Vaterartikelgruppe, Artikelgruppe, Menge, MengeBasis, Liefertermin) VALUES (1, 503, 5031, 'S-100', 0, '10', '100', '1000', 99, 99, '2026-11-03')
GO
INSERT INTO abaDisDatum (Datum, Monat, Week, Tagesnummer) VALUES ('2027-01-04', 2027001, 202701, 1)
GO
INSERT INTO abaDisDatum (Datum, Monat, Week, Tagesnummer) VALUES ('2027-01-11', 2027001, 202702, 1)
GO
INSERT INTO abaDisDatum (Datum, Monat, Week, Tagesnummer) VALUES ('2027-02-01', 2027002, 202705, 1)
GO
INSERT INTO abaArtikelPlanVorhersagenImport (Mandant, ImportId, ImportDatum, ImportBenutzer, ImportTyp) VALUES (1, 1, '2026-12-17', 'sa', 'm')
GO
INSERT INTO abaArtikelPlanVorhersagen (Mandant, ImportId, ID, Artikelnummer, AuspraegungsID, Date, Vorhersage, EnsembleMean, ARIMA, SARIMAX, HWES, RF, XGB, DeepLearning, GAM) VALUES (1, 1, 1, 'S-100', 0, '2027-01-04', 20, 21, 22, 23, 24, 0, 25, 26, 27)
GO
INSERT INTO abaArtikelPlanVorhersagen (Mandant, ImportId, ID, Artikelnummer, AuspraegungsID, Date, Vorhersage, EnsembleMean, ARIMA, SARIMAX, HWES, RF, XGB, DeepLearning, GAM) VALUES (1, 1, 2, 'S-100', 0, '2027-01-11', 10, 11, 12, 13, 14, 0, 15, 16, 17)
GO
INSERT INTO abaArtikelPlanVorhersagen (Mandant, ImportId, ID, Artikelnummer, AuspraegungsID, Date, Vorhersage, EnsembleMean, ARIMA, SARIMAX, HWES, RF, XGB, DeepLearning, GAM) VALUES (1, 1, 3, 'S-100', 0, '2027-02-01', 30, 31, 32, 33, 34, 0, 35, 36, 37)
GO
INSERT INTO abaArtikelPlanVorhersagen (Mandant, ImportId, ID, Artikelnummer, AuspraegungsID, Date, Vorhersage, EnsembleMean, ARIMA, SARIMAX, HWES, RF, XGB, DeepLearning, GAM) VALUES (1, 1, 4, 'X-999', 0, '2027-01-04', 7, 7, 7, 7, 7, 0, 7, 7, 7)
GO
-- the seeded import drew number 1 of the import counter
DELETE FROM USysTan WHERE Name = 'abaArtikelPlanVorhersagenImport' AND Mandant = 1
GO
INSERT INTO USysTan (Name, Mandant, Wert) VALUES ('abaArtikelPlanVorhersagenImport', 1, 1)
GO
-- stock issues of S-100 by a movement type that counts for the forecast (export mode LagerUmsatz)
DELETE FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'AKIWA'
GO
DELETE FROM ELBELORLagerplatzbuchungen WHERE Mandant = 1 AND BuchungsID IN (88001, 88002)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung, USER_IstAbsatzplanKIWirksam) VALUES (1, 'AKIWA', 'Warenausgang Verkauf', -1, -1)
GO
INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Bewegungsart, Artikelnummer, AuspraegungID, MengeBasis, Bewegungsdatum) VALUES
 (1, 88001, 'AKIWA', 'S-100', 0, 12, '2026-11-05'), (1, 88002, 'AKIWA', 'S-100', 0, 8, '2026-11-20')
GO
