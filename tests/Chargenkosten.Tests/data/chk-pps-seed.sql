-- Production feedback for the batch-cost jobs (CHK-03, 04, 06, 07), on top of chk-seed.sql, with the feedback types as 050
-- reads them (ChargenkostenEnum.RueckmeldungsTyp: 2 material, 6 finish report): production order FA 5001 made 10 pieces
-- of F-100 in batch P-1 (feedback 9002, type 6) from 20 pieces of A-100 batch CH-1 (feedback 9001, type 2), both started
-- on 2026-12-16; batch CH-1 itself was made by order 5000 on 2026-12-10 (feedback 9000, type 6).
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Artikelgruppe, Basismengeneinheit, Lagerfuehrung, Aktiv) VALUES ('F-100', 1, 'Baugruppe F', 'BAUGRUPPE F', 'FERTIG', 'Stk', -1, -1)
GO
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart, BatchID)
VALUES (9000, 1, 'A-100', 0, 5000, 50000, 6, 20, '2026-12-10 08:00:00', 1), (9001, 1, 'A-100', 0, 5001, 50011, 2, 20, '2026-12-16 08:00:00', 1), (9002, 1, 'F-100', 0, 5001, 50010, 6, 10, '2026-12-16 08:00:00', 1)
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, BatchID, Charge, Menge) VALUES (1, 9000, 1, 'CH-1', 20), (1, 9001, 1, 'CH-1', 20), (1, 9002, 1, 'P-1', 10)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, USER_EK, USER_KostenMaterial, USER_KostenArbeitsplatz) VALUES (1, 'F-100', 0, 'P-1', 0, 6, 1.5)
GO
-- the production order FA 5001 (F-100, 10 pieces), finished on 2026-12-16, cost centre 4000, cost unit F100
INSERT INTO ELBELORPpsFaBelege (Mandant, BelID, Artikelnummer, AuspraegungID, Sollmenge, Istmenge, Istendtermin, IstBeendet, Kostenstelle, Kostentraeger) VALUES (1, 5001, 'F-100', 0, 10, 10, '2026-12-16', -1, '4000', 'F100')
GO
-- the statistic accounts the FiBu hand-over credits per cost type (CHK-06): work place 8910, material 8920, finished quantity 8990
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250201004, 0, '*', '8910'), (1, 250201007, 0, '*', '8920'), (1, 250201038, 0, '*', '8990')
GO
