-- RNZ-41 (096 stock-posting proxy): K-100 is a shipping-unit article; stock booking 501 (receipt of 40 K-100 on bin 1)
-- holds pallet 340123450000001014 (pal-seed.sql) with its position of 40 in batch C1.
UPDATE ELBELORArtikel SET USER_IstPalettenArtikel = -1 WHERE Mandant = 1 AND Artikelnummer = 'K-100'
GO
INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Job, Bewegungsart, Bestandswirkung, Artikelnummer, AuspraegungID, HerkunftsLPKennung, ZielLPKennung, MengeLager, MengeBasis, Bewegungsdatum, Jahr, Benutzer) VALUES (1, 501, 0, 'WE', 1, 'K-100', 0, 0, 1, 40, 40, '2026-12-18', 2026, 'sa')
GO
INSERT INTO abaLagerPaletten (Mandant, BuchungsID, Versandeinheit, Belegjahr, PalID) VALUES (1, 501, 340123450000001014, 2026, 101)
GO
INSERT INTO abaLagerPalettenPos (Mandant, BuchungsID, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, Mengeneinheit, MengeArt, MengeBasis, MengeBasisEinheit, MengeBasisNKS) VALUES (1, 501, 340123450000001014, 2026, 1, 'K-100', 0, 40, 'Stk', 0, 40, 'Stk', 0)
GO
INSERT INTO abaLagerPalettenPosChargen (Mandant, BuchungsID, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 501, 340123450000001014, 2026, 1, 'C1', 40)
GO
