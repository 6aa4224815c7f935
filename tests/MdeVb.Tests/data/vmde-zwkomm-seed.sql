-- Seed for VMDE-05 with picking-run markers: article A-200 (12 pieces on place 11), pallet 1951 of 2026 on
-- place 11 with position 1 = 18 A-100 and position 2 = 12 A-200, and three picking documents (type V-KO of
-- vmde-seed.sql) of device VMDE: 2612190051 start (a reference of quantity 0), 6 A-100 from 1951/1, 4 A-200 from
-- 1951/2, end on place 21 (a new pallet: a reference of quantity 0 without a pallet); 2612190052 the same two lines
-- without markers; 2612190053 two runs (start, A-100, end 1, start, A-200, end 2). Loaded after vmde-seed.sql and
-- vmde-pal-seed.sql.
-- Runs on every start of the host runner: each block first removes its rows.
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer = 'A-200'
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Verkaufsmengeneinheit, DezimalstellenVK, UmrechnungsfaktorVK, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Aktiv)
VALUES ('A-200', 1, 'Mutter M6', 'Mutter M6', 'Stk', 0, 'Stk', 0, 1, 'Stk', 0, 1, -1, -1)
GO
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer = 'A-200'
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, Hauptlieferant, Wiederbeschaffungszeit, LetzterEK, MittlererEK) VALUES ('A-200', 1, 0, 'L10001', 5, 0.05, 0.04)
GO
DELETE FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND Artikelnummer = 'A-200'
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 951, 11, 'A-200', 0, 12)
GO
DELETE FROM abaPaletten WHERE Mandant = 1 AND Versandeinheit = 1951
GO
DELETE FROM abaPalettenPos WHERE Mandant = 1 AND Versandeinheit = 1951
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht, BewegungsId, Herstellungsdatum)
VALUES (1, 1951, 2026, 1951, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00')
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit)
VALUES (1, 1951, 2026, 1, 'A-100', 0, 'Schraube M6', 18, 0, 18, 'Stk', 'Stk'),
       (1, 1951, 2026, 2, 'A-200', 0, 'Mutter M6', 12, 0, 12, 'Stk', 'Stk')
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'VMDE' AND MdeBelID BETWEEN 2612190051 AND 2612190053
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'VMDE' AND MdeBelID BETWEEN 2612190051 AND 2612190053
GO
DELETE FROM abaMdeBelegePositionenReferenz WHERE MachineID = 'VMDE' AND MdeBelID BETWEEN 2612190051 AND 2612190053
GO
DELETE FROM abaMdeBelegePositionenReferenzPal WHERE MachineID = 'VMDE' AND MdeBelID BETWEEN 2612190051 AND 2612190053
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190051, 'V-KO', 'Kommissionierung', 'LU', 'D10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026),
       ('VMDE', 1, 0, 2612190052, 'V-KO', 'Kommissionierung', 'LU', 'D10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026),
       ('VMDE', 1, 0, 2612190053, 'V-KO', 'Kommissionierung', 'LU', 'D10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
-- position types: 1 article, 1001 start of a picking run, 1002 its end (the run's target pallet on its place)
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190051, 1, 1, 1001, '', '', 0, '', 0, 0, 0, 0, 0, 0),
       (1, 'VMDE', 0, 2612190051, 2, 2, 1, 'A-100', 'Schraube M6', 6, 'Stk', 6, 0, 21, 11, 21, 0),
       (1, 'VMDE', 0, 2612190051, 3, 3, 1, 'A-200', 'Mutter M6', 4, 'Stk', 4, 0, 21, 11, 21, 0),
       (1, 'VMDE', 0, 2612190051, 4, 4, 1002, '', '', 0, '', 0, 0, 21, 0, 21, 0),
       (1, 'VMDE', 0, 2612190052, 1, 1, 1, 'A-100', 'Schraube M6', 6, 'Stk', 6, 0, 21, 11, 21, 0),
       (1, 'VMDE', 0, 2612190052, 2, 2, 1, 'A-200', 'Mutter M6', 4, 'Stk', 4, 0, 21, 11, 21, 0),
       (1, 'VMDE', 0, 2612190053, 1, 1, 1001, '', '', 0, '', 0, 0, 0, 0, 0, 0),
       (1, 'VMDE', 0, 2612190053, 2, 2, 1, 'A-100', 'Schraube M6', 6, 'Stk', 6, 0, 21, 11, 21, 0),
       (1, 'VMDE', 0, 2612190053, 3, 3, 1002, '', '', 0, '', 0, 0, 21, 0, 21, 0),
       (1, 'VMDE', 0, 2612190053, 4, 4, 1001, '', '', 0, '', 0, 0, 0, 0, 0, 0),
       (1, 'VMDE', 0, 2612190053, 5, 5, 1, 'A-200', 'Mutter M6', 4, 'Stk', 4, 0, 21, 11, 21, 0),
       (1, 'VMDE', 0, 2612190053, 6, 6, 1002, '', '', 0, '', 0, 0, 21, 0, 21, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190051, 1, 0, 0, 'VMDE', 0, 0, 0, 0, 0),
       (1, 0, 2612190051, 2, 0, 0, 'VMDE', 6, 6, 0, 0, 0),
       (1, 0, 2612190051, 3, 0, 0, 'VMDE', 4, 4, 0, 0, 0),
       (1, 0, 2612190051, 4, 0, 0, 'VMDE', 0, 0, 0, 0, 0),
       (1, 0, 2612190052, 1, 0, 0, 'VMDE', 6, 6, 0, 0, 0),
       (1, 0, 2612190052, 2, 0, 0, 'VMDE', 4, 4, 0, 0, 0),
       (1, 0, 2612190053, 2, 0, 0, 'VMDE', 6, 6, 0, 0, 0),
       (1, 0, 2612190053, 3, 0, 0, 'VMDE', 0, 0, 0, 0, 0),
       (1, 0, 2612190053, 5, 0, 0, 'VMDE', 4, 4, 0, 0, 0),
       (1, 0, 2612190053, 6, 0, 0, 'VMDE', 0, 0, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190051, 2, 1, 0, 0, 1951, 2026, 1, 6, 6, 'VMDE'),
       (1, 0, 2612190051, 3, 1, 0, 0, 1951, 2026, 2, 4, 4, 'VMDE'),
       (1, 0, 2612190052, 1, 1, 0, 0, 1951, 2026, 1, 6, 6, 'VMDE'),
       (1, 0, 2612190052, 2, 1, 0, 0, 1951, 2026, 2, 4, 4, 'VMDE'),
       (1, 0, 2612190053, 2, 1, 0, 0, 1951, 2026, 1, 6, 6, 'VMDE'),
       (1, 0, 2612190053, 5, 1, 0, 0, 1951, 2026, 2, 4, 4, 'VMDE')
GO
