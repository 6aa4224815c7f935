-- VPV-03 with the usage quantities of a batch (company setting 250207101 = 1, usage quantity): article VPV-200 batch W7 was
-- made from 0.5 per piece of VPV-300 batch C1, C1 from 2 per piece of raw material VPV-RM batch R1 (goods usage rows of
-- 025, as the rebuild writes them); VPV-RM holds 10 g paper. Invoice 9002 and an open sales row: 4 pieces VPV-200/W7 in
-- January 2026.
INSERT INTO KHKMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250207101, 0, '*', '1')
GO
INSERT INTO abaWareneinsatzChargen (Mandant, BelID, Artikelnummer, AuspraegungID, Charge, KeyValue, MengeFM, WEArtikelnummer, WEAuspraegungID, WECharge, WEKeyValue, MengeMA, Faktor, MitAufloesenWareneinsatz)
VALUES (1, 6001, 'VPV-200', 0, 'W7', 'VPV-200::0::W7', 12, 'VPV-300', 0, 'C1', 'VPV-300::0::C1', 6, 0.5, -1),
       (1, 6002, 'VPV-300', 0, 'C1', 'VPV-300::0::C1', 10, 'VPV-RM', 0, 'R1', 'VPV-RM::0::R1', 20, 2, -1)
GO
INSERT INTO abaVerpackVerordnungInhaltsstoffeArtikel (Mandant, Artikelnummer, AuspraegungID, Inhaltsstoff, GueltigVon, GueltigBis, MengeInGramm, Vererbung) VALUES (1, 'VPV-RM', 0, 'PAPIER', '2026-01-01', '2026-12-31', 10, -1)
GO
INSERT INTO abaVerpackVerordnungRecalc (Mandant, Erfassungsart, Periode, Artikelnummer, AuspraegungID, Charge, ErstelltAm, VerarbeitetStatus, Kto, A0Land, A1Land, Liefertermin, Menge, GesamtpreisInternEW)
VALUES (1, 4000, 2026001, 'VPV-200', 0, 'W7', '2026-01-16', 0, 'D10000', 'DE', 'DE', '2026-01-16', 4, 8)
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Basismengeneinheit) VALUES (1, 'VPV-200', 'VPV2', 'Artikel aus Charge', 'Stk')
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, A0Land, WKz)
VALUES (1, 9002, 'VRE', 9002, '2026-01-16', 2026, 2026001, 'D10000', 'DE', 'EUR')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis, GesamtpreisInternEW)
VALUES (1, 9002, 9102, 1, 1, 'VPV-200', 0, 'Artikel aus Charge', 'Stk', 4, 4, 2, 8, 8)
GO
INSERT INTO KHKVKBelegePositionenChargen (Mandant, BelPosID, BelPosStID, Charge, Menge) VALUES (1, 9102, 0, 'W7', 4)
GO
