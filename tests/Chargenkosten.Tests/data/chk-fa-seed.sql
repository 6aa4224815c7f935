-- A production order for the batch-cost jobs CHK-03/04, on top of chk-pps-seed.sql, with the feedback types as 050 reads
-- them (2 material, 6 finish report): FA 5002 made 5 pieces of F-100 in batch P-2 (feedback 9012) from 10 pieces of
-- A-100 batch CH-2 at 5.00 (feedback 9011), both on 2026-12-17; the order is not finished yet.
INSERT INTO ELBELORPpsRueckmeldungen (RueckmeldungID, Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, MengeGut, IstEinzelpreis, IstGesamtpreis, DatumZeitStart, BatchID)
VALUES (9011, 1, 'A-100', 0, 5002, 50021, 2, 10, 10, 5, 50, '2026-12-17 08:00:00', 0), (9012, 1, 'F-100', 0, 5002, 50020, 6, 5, 5, 0, 0, '2026-12-17 08:00:00', 0)
GO
-- both booked without a stock place (PlatzID 0), with their batches
INSERT INTO ELBELORPpsRueckmeldungenLager (Mandant, RueckmeldungID, BatchID, SplitIndex, PlatzID, Menge, LagerbuchungID, KZBestandBuchen) VALUES (1, 9011, 0, 0, 0, 10, 0, 0), (1, 9012, 0, 0, 0, 5, 0, 0)
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, BatchID, PlatzID, BestandsID, Charge, Menge) VALUES (1, 9011, 0, 0, 0, 'CH-2', 10), (1, 9012, 0, 0, 0, 'P-2', 5)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, USER_EK) VALUES (1, 'F-100', 0, 'P-2', 0)
GO
INSERT INTO ELBELORPpsFaBelege (Mandant, BelID, Artikelnummer, AuspraegungID, Sollmenge, Istmenge, IstBeendet, Kostenstelle, Kostentraeger) VALUES (1, 5002, 'F-100', 0, 5, 5, 0, '4000', 'F100')
GO
