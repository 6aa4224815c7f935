-- Company 1 for the pallet label jobs, the applicator import and the pallet processing VPAL-15 … VPAL-17 (151).
-- Ids and document numbers 3000–3999, articles 'PC-…'. Seeded after vpal-1.sql (its article user fields).
-- Batch template of a production order (user field the applicator's print job reads).
ALTER TABLE ELBELORPpsFaBelege ADD USER_ChargePalVorlage varchar(255) NULL
GO
-- Batch user fields the current batch of a machine and order is looked up by.
ALTER TABLE ELBELORChargen ADD USER_MaschinenNr varchar(255) NULL
GO
ALTER TABLE ELBELORChargen ADD USER_FaBelID int NULL
GO
ALTER TABLE ELBELORChargen ADD USER_SchichtID int NULL
GO
ALTER TABLE ELBELORChargen ADD USER_IstFreigegeben smallint NULL
GO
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
-- Production order 3001 without PPS (abaPalettenFertigungsAuftraege): 960 pieces PC-300 to bin 3002, scheduled, open.
INSERT INTO abaPalettenFertigungsAuftraege (Mandant, BelID, Artikelnummer, AuspraegungID, PlatzID, Fertigungmenge, IstEingelastet, IstBeendet) VALUES (1, 3001, 'PC-300', 0, 3002, 960, -1, 0)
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
