-- Seed data for the sales-plan forecast jobs (001): two articles in one group, invoiced sales over three months of 2026
-- (one position a promotion), a delivery note that counts for no turnover, the export selection of workstation 7,
-- the planning calendar, a weekly and a monthly forecast import and an operative sales plan.
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('K-100', 'K-200', 'K-900')
GO
DELETE FROM ELBELORArtikelgruppen WHERE Mandant = 1
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen IN ('VFR', 'VLS')
GO
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID BETWEEN 9001 AND 9010
GO
DELETE FROM ELBELORVKBelegePositionen WHERE Mandant = 1 AND BelPosID BETWEEN 9101 AND 9120
GO
DELETE FROM ELBELORVariantenAnzeigeTexte WHERE Mandant = 1 AND AuspraegungID = 0
GO
DELETE FROM tabaAbsatzplanungKIExport WHERE Mandant = 1
GO
DELETE FROM abaDisDatum
GO
DELETE FROM abaArtikelPlanVorhersagenImport WHERE Mandant = 1
GO
DELETE FROM abaArtikelPlanVorhersagen WHERE Mandant = 1
GO
DELETE FROM ELBELORArtikelplanung WHERE Mandant = 1
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Hauptartikelgruppe, Vaterartikelgruppe, Artikelgruppe, Lagerfuehrung, Aktiv) VALUES
 (1, 'K-100', 'Kaffee 500 g; gemahlen', 'LEB', 'GET', 'KAF', -1, -1),
 (1, 'K-200', 'Tee 100 g', 'LEB', 'GET', 'KAF', -1, -1),
 (1, 'K-900', 'Rohkaffee gruen', 'LEB', 'GET', 'KAF', -1, -1)
GO
INSERT INTO ELBELORArtikelgruppen (Mandant, Hauptartikelgruppe, VaterArtikelgruppe, Artikelgruppe, Bezeichnung) VALUES (1, 'LEB', 'GET', 'KAF', 'Kaffee und Tee')
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, StatistikWirkungUmsatz) VALUES ('VFR', 1), ('VLS', 0)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen) VALUES (1, 9001, 'VFR'), (1, 9002, 'VFR'), (1, 9003, 'VFR'), (1, 9004, 'VLS')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, AuspraegungID, Hauptartikelgruppe, Vaterartikelgruppe, Artikelgruppe,
                                       MengeBasis, Liefertermin, USER_Aktion) VALUES
 (1, 9001, 9101, 'K-100', 0, 'LEB', 'GET', 'KAF', 10, '2026-09-03', 0),
 (1, 9001, 9102, 'K-100', 0, 'LEB', 'GET', 'KAF', 5, '2026-09-17', -1),
 (1, 9002, 9103, 'K-100', 0, 'LEB', 'GET', 'KAF', 12, '2026-10-08', 0),
 (1, 9002, 9104, 'K-200', 0, 'LEB', 'GET', 'KAF', 4, '2026-10-09', 0),
 (1, 9003, 9105, 'K-200', 0, 'LEB', 'GET', 'KAF', 6, '2026-11-12', NULL),
 (1, 9004, 9106, 'K-100', 0, 'LEB', 'GET', 'KAF', 99, '2026-11-12', 0)
GO
INSERT INTO ELBELORVariantenAnzeigeTexte (Mandant, AuspraegungID, AuspraegungText) VALUES (1, 0, 'ohne Variante')
GO
INSERT INTO tabaAbsatzplanungKIExport (Mandant, ConnId, Artikelnummer, AuspraegungId) VALUES (1, 7, 'K-200', 0)
GO
INSERT INTO abaDisDatum (Datum, Monat, Week, Tagesnummer) VALUES
 ('2027-01-04', 2027001, 202701, 1), ('2027-01-11', 2027001, 202702, 1), ('2027-02-01', 2027002, 202705, 1)
GO
INSERT INTO abaArtikelPlanVorhersagenImport (Mandant, ImportId, ImportDatum, ImportBenutzer, ImportTyp) VALUES
 (1, 1, '2026-12-01', 'sa', 'w'), (1, 2, '2026-12-02', 'sa', 'm')
GO
INSERT INTO abaArtikelPlanVorhersagen (Mandant, ImportId, ID, Artikelnummer, AuspraegungsID, Date, Vorhersage, EnsembleMean, ARIMA, SARIMAX, HWES, XGB,
                                       RF, DeepLearning, GAM, BestesModell) VALUES
 (1, 1, 1, 'K-100', 0, '2027-01-04', 11, 10, 12, 11, 10, 11, 0, 12, 10, 'ARIMA'),
 (1, 1, 2, 'K-100', 0, '2027-01-11', 9, 9, 10, 9, 8, 9, 0, 10, 9, 'ARIMA'),
 (1, 2, 1, 'K-100', 0, '2027-01-04', 20, 20, 21, 20, 19, 20, 0, 22, 20, 'HWES'),
 (1, 2, 2, 'K-100', 0, '2027-01-11', 22, 21, 23, 22, 20, 21, 0, 23, 21, 'HWES'),
 (1, 2, 3, 'K-100', 0, '2027-02-01', 30, 29, 31, 30, 28, 29, 0, 32, 29, 'HWES')
GO
INSERT INTO ELBELORArtikelplanung (Mandant, PlanID, Plannummer, Planart, PlanungStart, PlanungEnde) VALUES
 (1, 1, 'AP-2026', 1, '2026-01-01', '2026-12-31'), (1, 2, 'AP-2025', 1, '2025-01-01', '2025-12-31')
GO
DELETE FROM abaDisRessListe WHERE Mandant = 1
GO
INSERT INTO abaDisRessListe (Mandant, Artikelnummer, AuspraegungIDKopf, Matchcode, Ressourcenummer, RessAuspraegungID, RessMatchcode, Menge,
                             UmrechnungsFaktor, Lagermengeneinheit, ResslistenEbene) VALUES
 (1, 'K-100', 0, 'Kaffee 500 g; gemahlen', 'K-900', 0, 'Rohkaffee; gruen', 0.55, 1, 'kg', 1)
GO
-- stock movements: two sales issues count for the forecast, a transfer does not; a receipt (stock effect 1)
DELETE FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart IN ('KIV', 'KUM', 'KZU')
GO
DELETE FROM ELBELORLagerplatzbuchungen WHERE Mandant = 1 AND BuchungsID BETWEEN 9201 AND 9210
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung, USER_IstAbsatzplanKIWirksam) VALUES
 (1, 'KIV', 'Verkauf', -1, -1), (1, 'KUM', 'Umlagerung', 0, 0), (1, 'KZU', 'Zugang', 1, 0)
GO
INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Bewegungsart, Bewegungsdatum, Artikelnummer, AuspraegungID, MengeBasis) VALUES
 (1, 9201, 'KIV', '2026-10-05', 'K-100', 0, 8), (1, 9202, 'KIV', '2026-10-20', 'K-100', 0, 7), (1, 9203, 'KUM', '2026-10-21', 'K-100', 0, 50),
 (1, 9204, 'KZU', '2026-10-02', 'K-100', 0, 40)
GO
