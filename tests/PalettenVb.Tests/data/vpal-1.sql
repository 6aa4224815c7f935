-- Company 1 for the pallet jobs VPAL-01 … VPAL-05 (019). Ids and document numbers 1000–1999, articles 'PA-…'.
-- User fields that 019 reads (EtikettenConfigDataProvider, PalettePositionDataProvider): pallet label, units, packing scheme on
-- the article, weights on the article variant.
-- Storage bins 1001 (main store) and 1002 (dispatch) in store PA.
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, Dimensionsebene, IstGesperrt) VALUES (1001, 1, 'PA', 'PA-01', 'Hauptlager Paletten', 1, 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, Dimensionsebene, IstGesperrt) VALUES (1002, 1, 'PA', 'PA-02', 'Versand', 1, 0)
GO
-- Article PA-100 (cheese 500 g, base unit Stk, stock-kept).
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, Lagerfuehrung, DezimalstellenBasis) VALUES ('PA-100', 1, 'Bergkäse 500 g', 'PA-100', 'Stk', 'Stk', 'Stk', -1, 0)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('PA-100', 1, 0)
GO
-- Pallet 1001 (shipping unit 1001, 2026) in stock on bin 1001: PA-100 40 pieces.
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht, BewegungsId, Herstellungsdatum) VALUES (1, 1001, 2026, 1001, -1, 1001, 3, -1, 0, 1, '2026-12-17 15:00:00')
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit) VALUES (1, 1001, 2026, 1, 'PA-100', 0, 'Bergkäse 500 g', 40, 0, 40, 'Stk', 'Stk')
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 1001, 1001, 'PA-100', 0, 40)
GO
-- Stock movement type PAU: transfer (no stock effect) of pallets.
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'PAU', 'Umbuchung Palette', 0)
GO
-- Production variant (property 250203919), read by the pallet manager's split of pallets (kept if another seed set it).
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) SELECT 250203919, 0, 1, 'Variante Produktion', 'Bauknecht PPS', '*' WHERE NOT EXISTS (SELECT 1 FROM ELBELORMandanten WHERE Eigenschaft = 250203919 AND Mandant = 1)
GO
-- Stock movement type IU, which the picking documents of pallet splits book with (kept if another seed set it).
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) SELECT 1, 'IU', 'Umbuchung Palette', 0 WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'IU')
GO
-- VPAL-03 inventory: count list 1001 (2026, rolling pallet method, pallets synchronised) over bin 1001 (PA-100, book stock 40);
-- pallet 1001 counted there with 30 pieces.
INSERT INTO KHKIVBelege (Zaehlliste, Jahr, Mandant, Zaehldatum, IstVerbucht, ZaehllisteID, Inventurmethode, USER_MDEInventurmethode, USER_OhneNVEBehandlung) VALUES ('Z-PA-1001', 2026, 1, '2026-12-18', 0, 1001, 1, 1, 0)
GO
INSERT INTO KHKIVBelegePositionen (Mandant, ZaehllisteID, Position, PlatzId, Artikelnummer, AuspraegungID, Buchbestand, Istbestand, Chargenpflichtig, Seriennrpflichtig) VALUES (1, 1001, 1, 1001, 'PA-100', 0, 40, 30, 0, 0)
GO
INSERT INTO abaIVPaletten (Mandant, ZaehllisteID, Position, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 1001, 1, 1001, 2026, 1001, -1, 1001, 3, -1, 0)
GO
INSERT INTO abaIVPalettenPos (Mandant, ZaehllisteID, Position, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit) VALUES (1, 1001, 1, 1001, 2026, 1, 'PA-100', 0, 'Bergkäse 500 g', 30, 0, 30, 'Stk', 'Stk')
GO
-- VPAL-01 documents: sales document type VPA (delivery note of pallets, stock issue) and delivery note 1001 with 10 pieces
-- PA-100 from bin 1001.
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, Lagerbuchung, LagerbuchungWirkung) VALUES ('VPA', 'Lieferschein Paletten', -1, -1)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz) VALUES (1, 1001, 'VPA', 1001, '2026-12-18', 2026, 2026012, 'D10000', 'EUR')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis) VALUES (1, 1001, 1001, 1, 0, 'PA-100', 'Bergkäse 500 g', 'Stk', 10, 10, 0, 0)
GO
