-- Test data of the batch, serial-number, pallet, colli and load-carrier captures (tests/MdeNextApp.Tests/ChargeJobTests.cs).
-- Document types SUB* are in no tile group and not assigned to mde1 (the document-type list stays as it is); the tests start them by their Kennzeichen.
-- Quantities saved by these tests avoid 3 and 7, which the stock-movement tests look for.
-- Bin SUB-01 (PlatzID 901) in the main warehouse HL.
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (901, 1, 'HL', 'SUB-01', 'Sub 01', 0)
GO
-- Batch-managed article SUB-CH (Chargenpflicht 3) with batch SUB-C1 (4 on SUB-01) and one analysis characteristic (money type).
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Lagerfuehrung, Aktiv)
VALUES ('SUB-CH', 1, 'Chargenartikel', 'SUB-CH', 'Stk', 'Stk', 'Stk', 0, 3, 0, -1, -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('SUB-CH', 1, 0, NULL)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus) VALUES (1, 'SUB-CH', 0, 'SUB-C1', '2027-03-31', 3)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 901, 901, 'SUB-CH', 0, 'SUB-C1', 4)
GO
INSERT INTO abaAnalysenMerkmale (Mandant, MerkmalID, Bezeichnung, Nks, Type, Nullable, Aktiv) VALUES (1, 901, 'Feuchte %', 1, 5, -1, -1)
GO
INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, MerkmalID, AuspraegungID, SollwertNum, MDE, Aktiv) VALUES (1, 'SUB-CH', 901, 0, 12, -1, -1)
GO
-- Batch-managed article SUB-CB with batch SUB-C3 (4 on SUB-01), a yes/no characteristic and a required number.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Lagerfuehrung, Aktiv)
VALUES ('SUB-CB', 1, 'Chargenartikel Prüfung', 'SUB-CB', 'Stk', 'Stk', 'Stk', 0, 3, 0, -1, -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('SUB-CB', 1, 0, NULL)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus) VALUES (1, 'SUB-CB', 0, 'SUB-C3', '2027-03-31', 3)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 905, 901, 'SUB-CB', 0, 'SUB-C3', 4)
GO
INSERT INTO abaAnalysenMerkmale (Mandant, MerkmalID, Bezeichnung, Nks, Type, Nullable, Aktiv) VALUES (1, 902, 'Geprüft', 0, 1, -1, -1)
GO
INSERT INTO abaAnalysenMerkmale (Mandant, MerkmalID, Bezeichnung, Nks, Type, Nullable, Aktiv) VALUES (1, 903, 'Dichte', 1, 5, 0, -1)
GO
INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, MerkmalID, AuspraegungID, MDE, Aktiv) VALUES (1, 'SUB-CB', 902, 0, -1, -1)
GO
INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, MerkmalID, AuspraegungID, MDE, Aktiv) VALUES (1, 'SUB-CB', 903, 0, -1, -1)
GO
-- SUBCH: putting away into a bin (stock +1), batches asked (ChargenpflichtModus 1), analyses asked for every batch.
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, ChargenpflichtModus, ChargenAnalysenModus, MitChargenAnalysen)
VALUES ('SUBCH', 'Einlagerung Charge', -1, 1, 0, -1, NULL, 3, 0, 1, 1, -1)
GO
-- Serial-numbered article SUB-SN (Nachweispflicht 3: serials kept in stock), serial SUB-S0 in stock on SUB-01.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Lagerfuehrung, Aktiv)
VALUES ('SUB-SN', 1, 'Seriennummernartikel', 'SUB-SN', 'Stk', 'Stk', 'Stk', 0, 0, 3, -1, -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('SUB-SN', 1, 0, NULL)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 902, 901, 'SUB-SN', 0, NULL, 1)
GO
INSERT INTO ELBELORLagerplatzbestaendeSerienNr (Mandant, BestandsID, Seriennummer) VALUES (1, 902, 'SUB-S0')
GO
-- SUBSN: putting away into a bin, serial numbers asked (NachweispflichtModus 1).
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, ChargenpflichtModus, NachweispflichtModus)
VALUES ('SUBSN', 'Einlagerung Seriennummer', -1, 1, 0, -1, NULL, 3, 0, 0, 1)
GO
-- Pallet in pallet on SUB-01: master NVE 340000000000000900 holding NVE ...901 (6 x SUB-PA) and ...902 (4 x SUB-PA).
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Lagerfuehrung, Aktiv)
VALUES ('SUB-PA', 1, 'Palettenartikel', 'SUB-PA', 'Stk', 'Stk', 'Stk', 0, 0, 0, -1, -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('SUB-PA', 1, 0, NULL)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 903, 901, 'SUB-PA', 0, NULL, 10)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, LagerplatzID, IstInBestand, IstGeloescht, Aktiv) VALUES (1, 340000000000000900, 2026, 901, -1, 0, -1)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, LagerplatzID, IstInBestand, IstGeloescht, Aktiv, VaterVersandeinheit, VaterBelegjahr, VaterPosIndex) VALUES (1, 340000000000000901, 2026, 901, -1, 0, -1, 340000000000000900, 2026, 1)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, LagerplatzID, IstInBestand, IstGeloescht, Aktiv, VaterVersandeinheit, VaterBelegjahr, VaterPosIndex) VALUES (1, 340000000000000902, 2026, 901, -1, 0, -1, 340000000000000900, 2026, 2)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, Mengeneinheit, MengeBasis, MengeBasisEinheit) VALUES (1, 340000000000000901, 2026, 1, 'SUB-PA', 0, 6, 'Stk', 6, 'Stk')
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, Mengeneinheit, MengeBasis, MengeBasisEinheit) VALUES (1, 340000000000000902, 2026, 1, 'SUB-PA', 0, 4, 'Stk', 4, 'Stk')
GO
-- SUBPAL: taking out of stock by pallet; a pallet in a pallet lets the person choose (PalInPalWirkung 4).
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, ChargenpflichtModus, NachweispflichtModus, PalInPalWirkung, MengenVorschlagModus)
VALUES ('SUBPAL', 'Entnahme Palette', -1, -1, 0, -1, NULL, 3, 0, 0, 0, 4, 0)
GO
INSERT INTO abaMengeneinheiten (ME, IstGewichtseinheit, Umrechungsfaktor) SELECT 'kg', -1, 1 WHERE NOT EXISTS (SELECT 1 FROM abaMengeneinheiten WHERE ME = 'kg')
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, UmrechnungsfaktorVK, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Lagerfuehrung, Aktiv, USER_MengeArtColli)
VALUES ('SUB-CO', 1, 'Colliartikel', 'SUB-CO', 'kg', 'kg', 'Krt', 10, 3, 0, 0, -1, -1, 1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('SUB-CO', 1, 0, NULL)
GO
-- SUBCO: putting away with colli capture (Collipflicht -1) and the load carriers of each position asked in the quantity step (mode 2).
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, ChargenpflichtModus, NachweispflichtModus, Collipflicht, LadungstraegerAbfrageModusPosition)
VALUES ('SUBCO', 'Einlagerung Colli', -1, 1, 0, -1, NULL, 3, 0, 0, 0, -1, 2)
GO
-- Two pallets of SUB-PB on SUB-01 (NVE ...911 with 5, ...912 with 8), picked by article on the bin.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Lagerfuehrung, Aktiv)
VALUES ('SUB-PB', 1, 'Palettenartikel B', 'SUB-PB', 'Stk', 'Stk', 'Stk', 0, 0, 0, -1, -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('SUB-PB', 1, 0, NULL)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 904, 901, 'SUB-PB', 0, NULL, 13)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, LagerplatzID, IstInBestand, IstGeloescht, Aktiv) VALUES (1, 340000000000000911, 2026, 901, -1, 0, -1)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, LagerplatzID, IstInBestand, IstGeloescht, Aktiv) VALUES (1, 340000000000000912, 2026, 901, -1, 0, -1)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, Mengeneinheit, MengeBasis, MengeBasisEinheit) VALUES (1, 340000000000000911, 2026, 1, 'SUB-PB', 0, 5, 'Stk', 5, 'Stk')
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, Mengeneinheit, MengeBasis, MengeBasisEinheit) VALUES (1, 340000000000000912, 2026, 1, 'SUB-PB', 0, 8, 'Stk', 8, 'Stk')
GO
-- SUBPM: taking out of stock; after the bin the person picks an article of the bin and then its pallets there (ArtikelZuLagerplatzModus 2).
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, ChargenpflichtModus, NachweispflichtModus, ArtikelZuLagerplatzModus)
VALUES ('SUBPM', 'Entnahme Paletten am Platz', -1, -1, 0, -1, NULL, 3, 0, 0, 0, 2)
GO
