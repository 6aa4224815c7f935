-- Seed for EKL-07 (extended price entry, 057/058), on top of tests/Telrirel.Tests/data/telrirel-seed.sql: customer D100
-- buys A-100 (order confirmation BelID 1, delivery 2026-12-20, week 202651) at a special price of 0.42 from 20 pieces and
-- 0.45 from 1 piece, valid in December 2026, and a special discount of 3.5 % from 30 pieces; an expired special price
-- (November) of 0.10 must not count. The lines get the delivery date of the document; A-100 takes discounts.
INSERT INTO abaErwPreiserfassungSonderpreise (Mandant, ID, Kto, Artikelnummer, AuspraegungID, PreislisteID, DatumVon, DatumBis, AbMengeBasis, Einzelpreis, MengeArt)
VALUES (1, 1, 'D100', 'A-100', 0, 0, '2026-12-01', '2026-12-31', 20, 0.42, -1),
       (1, 2, 'D100', 'A-100', 0, 0, '2026-12-01', '2026-12-31', 1, 0.45, -1),
       (1, 3, 'D100', 'A-100', 0, 0, '2026-11-01', '2026-11-30', 1, 0.10, -1)
GO
INSERT INTO abaErwPreiserfassungSonderrabatte (Mandant, ID, Kto, Artikelnummer, AuspraegungID, PreislisteID, KalenderwocheVon, KalenderwocheBis, AbMengeBasis, Rabatt)
VALUES (1, 1, 'D100', 'A-100', 0, 0, 202649, 202653, 30, 3.5)
GO
UPDATE ELBELORVKBelegePositionen SET Liefertermin = '2026-12-20' WHERE Mandant = 1 AND BelID = 1
GO
UPDATE ELBELORArtikel SET IstRabattfaehig = -1 WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
