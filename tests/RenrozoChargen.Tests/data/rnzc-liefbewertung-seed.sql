-- Supplier rating by batch analyses (RNZ-15). Load after rnz-seed.sql and rnzc-seed.sql.
-- Two raw-milk suppliers, L-710 and L-720, each with two goods receipts of M-10 in December 2026.
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Gruppe, IstGesperrt, Aktiv) VALUES ('L-710', 'K', 1, 'Molkerei Alpen', 'MILCH', 0, -1)
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Gruppe, IstGesperrt, Aktiv) VALUES ('L-720', 'K', 1, 'Hof Sonnental', 'MILCH', 0, -1)
GO
INSERT INTO ELBELORGruppen (Typ, Gruppe, Mandant, Bezeichnung) VALUES (1250203801, '1', 1, 'Chemie')
GO
-- Value ranges of the pH value of M-10 (first range met, by ID): below 6.5 1 point, up to 6.8 3 points, above 6.8 2 points.
-- The fat content (characteristic 2) has no ranges: its tolerance rates it.
INSERT INTO abaArtikelAnalysenMerkmaleBew (ID, Mandant, Artikelnummer, AuspraegungID, MerkmalID, Operator, WertNum, Bewertung) VALUES (71, 1, 'M-10', 0, 1, '<', 6.5, 1)
GO
INSERT INTO abaArtikelAnalysenMerkmaleBew (ID, Mandant, Artikelnummer, AuspraegungID, MerkmalID, Operator, WertNum, Bewertung) VALUES (72, 1, 'M-10', 0, 1, '<=', 6.8, 3)
GO
INSERT INTO abaArtikelAnalysenMerkmaleBew (ID, Mandant, Artikelnummer, AuspraegungID, MerkmalID, Operator, WertNum, Bewertung) VALUES (73, 1, 'M-10', 0, 1, '>', 6.8, 2)
GO
-- Goods receipts: L-710 8101 (batches LA1, LA2) and 8102 (LA3); L-720 8201 (LB1, LB2) and 8202 (LB3).
INSERT INTO ELBELOREKBelege (Mandant, BelID, Belegkennzeichen, Belegjahr, Belegnummer, Belegdatum, Periode, A0Empfaenger) VALUES
    (1, 8101, 'EWE', 2026, 101, '2026-12-02 00:00:00', 2026012, 'L-710'), (1, 8102, 'EWE', 2026, 102, '2026-12-09 00:00:00', 2026012, 'L-710'),
    (1, 8201, 'EWE', 2026, 201, '2026-12-03 00:00:00', 2026012, 'L-720'), (1, 8202, 'EWE', 2026, 202, '2026-12-10 00:00:00', 2026012, 'L-720')
GO
INSERT INTO ELBELOREKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge) VALUES
    (1, 8101, 8111, 'M-10', 0, 'Rohmilch', 'l', 2000), (1, 8102, 8121, 'M-10', 0, 'Rohmilch', 'l', 1000),
    (1, 8201, 8211, 'M-10', 0, 'Rohmilch', 'l', 2000), (1, 8202, 8221, 'M-10', 0, 'Rohmilch', 'l', 1000)
GO
INSERT INTO KHKEKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge) VALUES
    (1, 8111, 0, 'LA1', 1000), (1, 8111, 0, 'LA2', 1000), (1, 8121, 0, 'LA3', 1000),
    (1, 8211, 0, 'LB1', 1000), (1, 8211, 0, 'LB2', 1000), (1, 8221, 0, 'LB3', 1000)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, USER_ErstelltDatum) VALUES
    (1, 'M-10', 0, 'LA1', '2026-12-07 00:00:00', '2026-12-02 00:00:00'), (1, 'M-10', 0, 'LA2', '2026-12-07 00:00:00', '2026-12-02 00:00:00'),
    (1, 'M-10', 0, 'LA3', '2026-12-14 00:00:00', '2026-12-09 00:00:00'), (1, 'M-10', 0, 'LB1', '2026-12-08 00:00:00', '2026-12-03 00:00:00'),
    (1, 'M-10', 0, 'LB2', '2026-12-08 00:00:00', '2026-12-03 00:00:00'), (1, 'M-10', 0, 'LB3', '2026-12-15 00:00:00', '2026-12-10 00:00:00')
GO
-- Incoming analyses: pH (rated by the ranges above) and fat content 3.5-4.5 % (within: 0, outside: -1).
-- L-710: LA1 pH 6.7 / fat 4.0, LA2 pH 6.6 / 3.9, LA3 pH 6.9 / 4.1. L-720: LB1 pH 6.3 / 3.1 (outside), LB2 pH 6.9 / 3.8, LB3 pH 6.4 / 3.7.
INSERT INTO dalnoViaAnalysen (Mandant, Artikelnummer, AuspraegungID, Charge, AnalysenReferenz, MerkmalID, Bezeichnung, MerkmalGruppe, AnalysenID, Datum,
    IstwertNum, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum, IstAusserToleranz) VALUES
    (1, 'M-10', 0, 'LA1', 'EMPTY', 1, 'pH-Wert', 1, 9101, '2026-12-02 00:00:00', 6.7, 6.7, 6.5, 6.8, 0),
    (1, 'M-10', 0, 'LA1', 'EMPTY', 2, 'Fett i. Tr.', 1, 9102, '2026-12-02 00:00:00', 4.0, 4.0, 3.5, 4.5, 0),
    (1, 'M-10', 0, 'LA2', 'EMPTY', 1, 'pH-Wert', 1, 9103, '2026-12-02 00:00:00', 6.6, 6.7, 6.5, 6.8, 0),
    (1, 'M-10', 0, 'LA2', 'EMPTY', 2, 'Fett i. Tr.', 1, 9104, '2026-12-02 00:00:00', 3.9, 4.0, 3.5, 4.5, 0),
    (1, 'M-10', 0, 'LA3', 'EMPTY', 1, 'pH-Wert', 1, 9105, '2026-12-09 00:00:00', 6.9, 6.7, 6.5, 6.8, -1),
    (1, 'M-10', 0, 'LA3', 'EMPTY', 2, 'Fett i. Tr.', 1, 9106, '2026-12-09 00:00:00', 4.1, 4.0, 3.5, 4.5, 0),
    (1, 'M-10', 0, 'LB1', 'EMPTY', 1, 'pH-Wert', 1, 9201, '2026-12-03 00:00:00', 6.3, 6.7, 6.5, 6.8, -1),
    (1, 'M-10', 0, 'LB1', 'EMPTY', 2, 'Fett i. Tr.', 1, 9202, '2026-12-03 00:00:00', 3.1, 4.0, 3.5, 4.5, -1),
    (1, 'M-10', 0, 'LB2', 'EMPTY', 1, 'pH-Wert', 1, 9203, '2026-12-03 00:00:00', 6.9, 6.7, 6.5, 6.8, -1),
    (1, 'M-10', 0, 'LB2', 'EMPTY', 2, 'Fett i. Tr.', 1, 9204, '2026-12-03 00:00:00', 3.8, 4.0, 3.5, 4.5, 0),
    (1, 'M-10', 0, 'LB3', 'EMPTY', 1, 'pH-Wert', 1, 9205, '2026-12-10 00:00:00', 6.4, 6.7, 6.5, 6.8, -1),
    (1, 'M-10', 0, 'LB3', 'EMPTY', 2, 'Fett i. Tr.', 1, 9206, '2026-12-10 00:00:00', 3.7, 4.0, 3.5, 4.5, 0)
GO
