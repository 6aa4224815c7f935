-- Company 1 for the pallet GARRITIX jobs VPAL-12 … VPAL-14 (020), on top of ../PalettenVb.Tests/data/vpal-1.sql (pallet 1001:
-- PA-100 40 pieces on bin 1001; delivery note 1001 of type VPA with 10 pieces PA-100). Ids 1200–1299.
-- Document type VPA keeps pallets (USER_MitPaletten) and counts weights from its pallets when finalised
-- (USER_MitKalkulationGewichte 4 = FinalizeAufPaletten, 019's abaEnumPal.KalkulationGewichte).
UPDATE ELBELORVKBelegarten SET USER_PalettenExport = 0, USER_TransporteinheitenExport = 0, USER_MitPaletten = -1, USER_MitKalkulationGewichte = 4, USER_MitLadungstraeger = 0 WHERE Kennzeichen = 'VPA'
GO
-- delivery note 1201 (VPA) with 10 pieces PA-100 on line 1201, and delivery note 1202 made from it (reference 1201), its
-- line 1202 copied from line 1201
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz) VALUES (1, 1201, 'VPA', 1201, '2026-12-18', 2026, 2026012, 'D10000', 'EUR')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis) VALUES (1, 1201, 1201, 1, 1, 'PA-100', 'Bergkäse 500 g', 'Stk', 10, 10, 0, 0)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz, ReferenzBelID) VALUES (1, 1202, 'VPA', 1202, '2026-12-19', 2026, 2026012, 'D10000', 'EUR', 1201)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis) VALUES (1, 1202, 1202, 1, 1, 'PA-100', 'Bergkäse 500 g', 'Stk', 10, 10, 0, 0)
GO
-- both lines take their 10 pieces from bin 1001
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis) VALUES (1, 1201, 1001, 10, 10)
GO
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis) VALUES (1, 1202, 1001, 10, 10)
GO
-- pallet 1001 on line 1201 of delivery note 1201 and on the document: 10 pieces PA-100 at 0.54 kg gross, 0.5 kg net a piece
INSERT INTO abaVKPaletten (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 1201, 1201, 0, 1001, 2026, 1001, -1, 1001, 3, -1, 0)
GO
INSERT INTO abaVKPalettenPos (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit, GewichtBasisBrutto, GewichtBasisNetto) VALUES (1, 1201, 1201, 0, 1001, 2026, 1, 'PA-100', 0, 'Bergkäse 500 g', 10, 0, 10, 'Stk', 'Stk', 0.54, 0.5)
GO
INSERT INTO abaVKPaletten (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 1201, 0, 0, 1001, 2026, 1001, -1, 1001, 3, -1, 0)
GO
-- VPAL-14: stock booking 1250 (PAU, no stock effect) moves pallet 1001 (PA-100 40) from bin 1001 to bin 1002; the pallet
-- is held with the booking (abaLagerPaletten), as the stock booking assistant keeps it
INSERT INTO ELBELORLagerplatzbuchungen (Mandant, BuchungsID, Bewegungsart, Bestandswirkung, Artikelnummer, AuspraegungID, HerkunftsLPKennung, ZielLPKennung, MengeLager, MengeBasis, Bewegungsdatum, Jahr, Benutzer, Status) VALUES (1, 1250, 'PAU', 0, 'PA-100', 0, 1001, 1002, 40, 40, '2026-12-19', 2026, 'sa', 0)
GO
INSERT INTO abaLagerPaletten (Mandant, BuchungsID, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 1250, 1001, 2026, 1001, -1, 1002, 3, -1, 0)
GO
INSERT INTO abaLagerPalettenPos (Mandant, BuchungsID, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit) VALUES (1, 1250, 1001, 2026, 1, 'PA-100', 0, 'Bergkäse 500 g', 40, 0, 40, 'Stk', 'Stk')
GO
