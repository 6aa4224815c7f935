-- Company 1 for the pallet label jobs, the applicator import and the pallet processing VPAL-15 … VPAL-17 (151).
-- Ids and document numbers 3000–3999, articles 'PC-…'. Seeded after vpal-1.sql (its article user fields).
-- Batch template of a production order (user field the applicator's print job reads).
-- Bins 3001 (production) and 3002 (finished goods) in store PC.
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, Dimensionsebene, IstGesperrt) VALUES (3001, 1, 'PC', 'PC-01', 'Produktion', 1, 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, Dimensionsebene, IstGesperrt) VALUES (3002, 1, 'PC', 'PC-02', 'Fertigwaren', 1, 0)
GO
-- Article PC-300 (yoghurt 150 g, base unit Stk, stock-kept): 12 pieces a carton (trade unit), 40 cartons a pallet.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, Lagerfuehrung, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, USER_VPVKUmrechnung, USER_UmrechnungHandelseinheit, USER_MengeartHandelseinheit, USER_HandelseinheitME, USER_StckLage, USER_Lagen, USER_PalettenetikettName, USER_PalettenetikettDrucker, USER_PalettenetikettAnzahl) VALUES ('PC-300', 1, 'Joghurt 150 g', 'PC-300', 'Stk', 'Stk', 'Stk', -1, 0, 0, 0, 40, 12, -1, 'KRT', 10, 4, 'PAL1', 'ZEBRA1', 1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('PC-300', 1, 0)
GO
-- Production order 3001 without PPS (abaPalettenFertigungsAuftraege): 960 pieces PC-300 to bin 3002, scheduled, open; it
-- books internal production order 3601.
INSERT INTO abaPalettenFertigungsAuftraege (Mandant, BelID, IFBelID, Istmenge, Artikelnummer, AuspraegungID, PlatzID, Fertigungmenge, IstEingelastet, IstBeendet) VALUES (1, 3001, 3601, 0, 'PC-300', 0, 3002, 960, -1, 0)
GO
-- An earlier, finished label job 3000 of order 3001 on machine 07 (a new job of the order takes its machine).
INSERT INTO abaPalettenEtikettenJobs (Mandant, ProdAuftragNr, PalettenJob, Artikelnummer, AuspraegungID, MaschinenNr, IstFreigegeben, IstBeendet, IstTemporaer) VALUES (1, 3001, 3000, 'PC-300', 0, '07', -1, -1, 0)
GO
-- Label job 3002 of order 3001 on machine 07, prepared and not yet released: PC-300, 40 cartons (KRT, 12 pieces) a
-- pallet, 10 a layer on 4 layers, target bin 3002, target quantity 960 pieces.
INSERT INTO abaPalettenEtikettenJobs (Mandant, ProdAuftragNr, PalettenJob, Artikelnummer, Bezeichnung1, Periode, MaschinenNr, Ziellager, ZielLagerplatzID, MehrprodZulaessig, IstFreigegeben, IstBeendet, IstTemporaer, MEHandelseinheit, MengeHandelseinheiten, AnzahlIEKartonProLage, AnzahlLagen, AuspraegungID, Belegjahr, Sollmenge, SollmengeBasis, SollmengeEinheit, SollmengeArt, Menge, MengeBasis, Mengeneinheit, MengeArt, MengeBasisEinheit, MengeBasisNKS, MengeLagerUmrechnung, MengeLagerEinheit, MengeVKUmrechnung, MengeVKEinheit, MengeVPUmrechnung, MengeartHandelseinheit, MengeHandelseinheitUmrechnung, Chargenpflicht, Nachweispflicht) VALUES (1, 3001, 3002, 'PC-300', 'Joghurt 150 g', 2026012, '07', 'PC', 3002, 0, 0, 0, 0, 'KRT', 40, 10, 4, 0, 2026, 960, 960, 'Stk', 0, 480, 480, 'Stk', 0, 'Stk', 0, 1, 'Stk', 1, 'Stk', 1, -1, 12, 0, 0)
GO
-- VPAL-16: the applicator of machine 07 reported pallet 3101 (2026) of order 3001: PC-300, 40 cartons, bin 3002; and
-- pallet 3102 with batch C-3102 (good until 2027-03-31), whose batch needs the batch management licence.
INSERT INTO abaPalEtiApplikatorPaletten (Versandeinheit, Belegjahr, MaschinenNr, Artikelnummer, AuspraegungID, PlatzID, Herstellungsdatum, ProdAuftragNr, IstAnbruchPalette, MengeHandelseinheiten, LfdNummerInFA, AnzahlIEKartonProLage, AnzahlLagen, IstImportiert, IstGeaendert, IstAenderungImportiert, IstFehler) VALUES (3101, 2026, '07', 'PC-300', 0, 3002, '2026-12-18 10:00:00', 3001, 0, 40, '1', 10, 4, 0, 0, 0, 0)
GO
INSERT INTO abaPalEtiApplikatorPaletten (Versandeinheit, Belegjahr, MaschinenNr, Artikelnummer, AuspraegungID, PlatzID, Herstellungsdatum, ProdAuftragNr, IstAnbruchPalette, MengeHandelseinheiten, Charge, Verfallsdatum, LfdNummerInFA, AnzahlIEKartonProLage, AnzahlLagen, IstImportiert, IstGeaendert, IstAenderungImportiert, IstFehler) VALUES (3102, 2026, '07', 'PC-300', 0, 3002, '2026-12-18 10:05:00', 3001, 0, 40, 'C-3102', '2027-03-31', '2', 10, 4, 0, 0, 0, 0)
GO
-- VPAL-17: internal production order 3601 of order 3001 (960 pieces PC-300).
INSERT INTO KHKIFAuftraege (Mandant, BelID, Artikelnummer, AuspraegungID, Bezeichnung1, MengeBasis, MengeBasisEinheit) VALUES (1, 3601, 'PC-300', 0, 'Joghurt 150 g', 960, 'Stk')
GO
-- Its component: 0.15 kg milk PC-MILCH a piece (144 kg), taken from its bin 3001 (200 kg in stock) with movement type EF.
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Basismengeneinheit, Chargenpflicht, Lagerfuehrung, PlatzID) VALUES (1, 'PC-MILCH', 'MILCH', 'Milch', 'kg', 0, -1, 3001)
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID, MittlererEK) VALUES (1, 'PC-MILCH', 0, 0.5)
GO
INSERT INTO KHKIFAuftraegeStuecklisten (Mandant, BelID, Sortierung, Artikelnummer, AuspraegungID, MengeFaktor, MengeBasis, MengeBasisEinheit) VALUES (1, 3601, 1, 'PC-MILCH', 0, 0.15, 144, 'kg')
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 3001, 3001, 'PC-MILCH', 0, 200)
GO
-- Order 3001 also as PPS production order (for the BRARARIX variant): 960 pieces PC-300 to bin 3002, open.
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt) VALUES (3001, 1, 0, 2026, 3001, 'PC-300', 'Joghurt 150 g', 'PC-300', 960, 960, 0, '2026-12-18', '2026-12-22', 0, 0, 0, 3002, 'ZF', -1, -1, '')
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) SELECT 1, 'ZF', 'Zugang Fertigung', 1 WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'ZF')
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) SELECT 1, 'EF', 'Entnahme Fertigung', -1 WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'EF')
GO
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende, Gesperrt) SELECT 1, 2026012, 2026, 12, '2026-12-01', '2026-12-31 23:59:59', 0 WHERE NOT EXISTS (SELECT 1 FROM ELBELORMandantenPerioden WHERE Mandant = 1 AND Jahr = 2026 AND Periode = 12)
GO
-- Pallet processing books a finished-goods feedback per pallet (property 250203924 = 1, PPS).
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203924, 0, 1, 'Paletten Rueckmeldungstyp', '1', '*')
GO
-- The completion report (material withdrawal) of the processed pallets runs as a second step (property 250203931 = 2).
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203931, 0, 1, 'Paletten Fertigmeldung', '2', '*')
GO
-- Pallet 3201 (2026) of order 3001 and job 3002: 480 pieces PC-300 (40 cartons), printed and scanned at machine 07, not
-- processed yet.
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, ProdAuftragNr, MaschinenNr, ZielLagerplatzID, LagerplatzID, PalettenEtikettenJob, Herstellungsdatum, GedrucktDatum, GescanntDatum, IstFreigegeben, FreigabeStatus, Aktiv, IstGeloescht, IstInBestand, IstScanVerarbeitet, IstScanVerarbeitetFehler, IstVerarbeitet2Fertigmeldung, IstVerarbeitet2FertigmeldungFehler, IstManuellGescannt) VALUES (1, 3201, 2026, 3201, 3001, '07', 3002, 3002, 3002, '2026-12-18 11:00:00', '2026-12-18 11:00:00', '2026-12-18 11:30:00', -1, 3, -1, 0, 0, 0, 0, 0, 0, 0)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit, MengeHandelseinheiten, MEHandelseinheit, MengeHandelseinheitUmrechnung, MengeartHandelseinheit, MengeLagerUmrechnung, MengeVKUmrechnung, MengeVPUmrechnung) VALUES (1, 3201, 2026, 1, 'PC-300', 0, 'Joghurt 150 g', 480, 0, 480, 'Stk', 'Stk', 40, 'KRT', 12, -1, 1, 1, 1)
GO
