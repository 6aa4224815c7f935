-- EDI-17 (013 sWertPalette/dWertPalette), on top of edi-seed.sql: the label row of pallet 5001 (A-100, batch CH-77,
-- 24 pieces) and a deleted label row of pallet 5002.
INSERT INTO abaPalettenEtiketten (Mandant, PalID, Artikelnummer, AuspraegungId, Charge, Menge, IstGeloescht) VALUES (1, 5001, 'A-100', 0, 'CH-77', 24, 0), (1, 5002, 'A-100', 0, 'CH-78', 12, -1)
GO
