-- ETI-05 on the host runner (with eti-seed.sql): stock booking 7301 saved, a receipt (ZU, with labels) of 5 E-100 at
-- 2.50 onto place L1-01: `garritix 109 BuchungsID=7301`
INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Bewegungsart, Bestandswirkung, Artikelnummer, AuspraegungID, ZielLPKennung, MengeLager, MengeBasis, Einzelpreis, Bewegungsdatum, Jahr, Benutzer)
VALUES (1, 7301, 'ZU', 1, 'E-100', 0, 1, 5, 5, 2.5, '2026-12-18', 2026, 'sa')
GO
