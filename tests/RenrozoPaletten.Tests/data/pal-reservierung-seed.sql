-- RNZ-38 pallet reservations: pallets are taken FIFO (property 250203959 = 1) from all released states (250203975 = 0);
-- K-100 is a shipping-unit article (user field USER_IstPalettenArtikel);
-- production order 5001 has reserved 10 pieces K-100 batch C1 of pallet 340123450000001014 (position 1) on bin 1.
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203959, 0, 1, 'Paletten Entnahme', '1', '*')
GO
INSERT INTO abaReservierungen (Mandant, Type, BelID, BelPosID, BelPosStID, PlatzID, VorPosID, Artikelnummer, AuspraegungID, MengeLager, MengeBasis, ReservierungWirkung, Charge, IstGeloescht, IstTemporaer, Versandeinheit, Belegjahr, StId)
VALUES (1, 80, 5001, 0, 0, 1, 0, 'K-100', 0, 10, 10, -1, 'C1', 0, 0, 340123450000001014, 2026, 1)
GO
UPDATE ELBELORArtikel SET USER_IstPalettenArtikel = -1 WHERE Mandant = 1 AND Artikelnummer = 'K-100'
GO
