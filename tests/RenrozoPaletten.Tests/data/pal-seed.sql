-- Company 1 for the pallet jobs (026). Load after rnz-seed.sql.
-- Plant number (GLN) 4012345, SSCC reserve digit 3, pallet id format 8 digits, release status for new pallets: released (3).
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203920, 0, 1, 'Betriebsnummer', '4012345', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203938, 0, 1, 'NVE Reserveziffer', '3', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203990, 0, 1, 'NVE ID Format', '00000000', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203970, 0, 1, 'Freigabestatus neue Palette', '3', '*')
GO
-- Load carrier EURO (Euro pallet, 25 kg) and layer separator ZW (0.5 kg); K-100 takes one EURO per pallet and one ZW per layer.
INSERT INTO abaLadungstraeger (Mandant, Ladungstraeger, Bezeichnung, Matchcode, Gewicht, Artikelnummer, Aktiv, Typ) VALUES (1, 'EURO', 'Europalette', 'EURO', 25, 'LT-EURO', -1, 0)
GO
INSERT INTO abaLadungstraeger (Mandant, Ladungstraeger, Bezeichnung, Matchcode, Gewicht, Aktiv, Typ) VALUES (1, 'ZW', 'Zwischenlage', 'ZW', 0.5, -1, 1)
GO
INSERT INTO abaArtikelLadungstraeger (Mandant, Artikelnummer, AuspraegungID, Ladungstraeger, Typ, AnzahlFaktor, Berechnungsart) VALUES (1, 'K-100', 0, 'EURO', 0, 1, 0)
GO
INSERT INTO abaArtikelLadungstraeger (Mandant, Artikelnummer, AuspraegungID, Ladungstraeger, Typ, AnzahlFaktor, Berechnungsart) VALUES (1, 'K-100', 0, 'ZW', 1, 1, 1)
GO
-- Pallet 340123450000001014 (2026) in stock on bin 1: K-100 batch C1 40 pieces, 12 per layer, 0.5 kg net / 0.55 kg gross each.
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 340123450000001014, 2026, 101, -1, 1, 3, -1, 0)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit, MengeartHandelseinheit, AnzahlIEKartonProLage, GewichtBasisNetto, GewichtBasisBrutto)
VALUES (1, 340123450000001014, 2026, 1, 'K-100', 0, 'Bergkäse 500 g', 40, 0, 40, 'Stk', 'Stk', 0, 12, 0.5, 0.55)
GO
INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 340123450000001014, 2026, 1, 'C1', 40)
GO
INSERT INTO abaPalettenLadungstraeger (Mandant, Versandeinheit, BelegJahr, Ladungstraeger, Typ, Bezeichnung, Gewicht, Anzahl, AnzahlFaktor, Berechnungsart) VALUES (1, 340123450000001014, 2026, 'EURO', 0, 'Europalette', 25, 1, 1, 0)
GO
-- Tracking of that pallet: production receipt (event 1, 2 = Produktion, stock effect 1 = Zugang) of 40 pieces batch C1 on bin 1.
INSERT INTO abaTrackingEvent (Mandant, EventTyp, IstReverced, LagerWirkung, ZielLagerPlatzId, Benutzer, Datum, AppDatum) VALUES (1, 2, 0, 1, 1, 'sa', '2026-12-17 15:00:00', '2026-12-17')
GO
INSERT INTO abaTrackingPalettenPos (TrackingID, Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, MengeBasis) VALUES (1, 1, 340123450000001014, 2026, 1, 'K-100', 0, 40)
GO
INSERT INTO abaTrackingPalettenPosChargen (TrackingID, Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 1, 340123450000001014, 2026, 1, 'C1', 40)
GO
-- Second pallet of K-100 batch C1 on bin 1, moved in later (BewegungsId 2): 10 pieces.
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht, BewegungsId, Herstellungsdatum) VALUES (1, 340123450000001021, 2026, 102, -1, 1, 3, -1, 0, 2, '2026-12-17 16:00:00')
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, MengeArt, MengeBasis) VALUES (1, 340123450000001021, 2026, 1, 'K-100', 0, 10, 0, 10)
GO
INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 340123450000001021, 2026, 1, 'C1', 10)
GO
UPDATE abaPaletten SET BewegungsId = 1, Herstellungsdatum = '2026-12-17 15:00:00' WHERE Mandant = 1 AND Versandeinheit = 340123450000001014
GO
-- K-100 packing scheme and weights: 12 pieces per layer, base unit Stk, 0.5 kg net / 0.55 kg gross each; label PAL1 on printer ZEBRA1.
UPDATE ELBELORArtikel SET USER_StckLage = 12, USER_MengeartHandelseinheit = 0, USER_PalettenetikettName = 'PAL1', USER_PalettenetikettDrucker = 'ZEBRA1', USER_PalettenetikettAnzahl = 2, Basismengeneinheit = 'Stk' WHERE Mandant = 1 AND Artikelnummer = 'K-100'
GO
UPDATE ELBELORArtikelVarianten SET USER_GewichtBasisNetto = 0.5, USER_GewichtBasisBrutto = 0.55 WHERE Mandant = 1 AND Artikelnummer = 'K-100' AND AuspraegungID = 0
GO
-- Shift numbers drawn so far (shifts 1 and 2 of rnz-seed.sql), for the automatic shift change (094, RNZ-32).
INSERT INTO USysTan (Name, Mandant, Wert) VALUES ('abaSchicht', 1, 2)
GO
-- Feedback numbers drawn so far (the feedbacks of rnz-seed.sql), for the PPS processing of shipping units (RNZ-35).
INSERT INTO USysTan (Name, Mandant, Wert) SELECT 'ELBELORPpsRueckmeldungen', 1, MAX(RueckmeldungID) FROM ELBELORPpsRueckmeldungen
GO
