-- Company 1 for the pallet jobs (026). Load after rnz-userfields.sql and rnz-seed.sql.
-- Columns of LadungstraegerItem that 160's pallet tables lack (160/sql runs after 026/sql).
ALTER TABLE abaPalettenLadungstraeger ADD Volumen decimal(21,8) NULL
GO
ALTER TABLE abaPalettenLadungstraeger ADD Raumgewicht decimal(21,8) NULL
GO
ALTER TABLE abaLadungstraeger ADD Volumen decimal(21,8) NULL
GO
ALTER TABLE abaLadungstraeger ADD Raumgewicht decimal(21,8) NULL
GO
ALTER TABLE abaLadungstraeger ADD GewichtsFaktor decimal(21,8) NULL
GO
ALTER TABLE abaLadungstraeger ADD WandHoehe decimal(21,8) NULL
GO
-- Plant number (GLN) 4012345, SSCC reserve digit 3, pallet id format 8 digits, release status for new pallets: released (3).
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203920, 0, 1, 'Betriebsnummer', '4012345', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203938, 0, 1, 'NVE Reserveziffer', '3', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203990, 0, 1, 'NVE ID Format', '00000000', '*')
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203970, 0, 1, 'Freigabestatus neue Palette', '3', '*')
GO
-- Load carrier EURO (Euro pallet, 25 kg) and layer separator ZW (0.5 kg); K-100 takes one EURO per pallet and one ZW per layer.
INSERT INTO abaLadungstraeger (Mandant, Ladungstraeger, Bezeichnung, Matchcode, Gewicht, Artikelnummer, Aktiv, Typ) VALUES (1, 'EURO', 'Europalette', 'EURO', 25, 'LT-EURO', -1, 0)
GO
INSERT INTO abaLadungstraeger (Mandant, Ladungstraeger, Bezeichnung, Matchcode, Gewicht, Aktiv, Typ) VALUES (1, 'ZW', 'Zwischenlage', 'ZW', 0.5, -1, 1)
GO
INSERT INTO abaArtikelLadungstraeger (Mandant, Artikelnummer, AuspraegungID, Ladungstraeger, Typ, AnzahlFaktor, Berechnungsart) VALUES (1, 'K-100', 0, 'EURO', 0, 1, 0)
GO
INSERT INTO abaArtikelLadungstraeger (Mandant, Artikelnummer, AuspraegungID, Ladungstraeger, Typ, AnzahlFaktor, Berechnungsart) VALUES (1, 'K-100', 0, 'ZW', 1, 1, 1)
GO
-- Pallet 340123450000000013 (2026) in stock on bin 1: K-100 batch C1 40 pieces, 12 per layer, 0.5 kg net / 0.55 kg gross each.
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 340123450000000013, 2026, 1, -1, 1, 3, -1, 0)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit, MengeartHandelseinheit, AnzahlIEKartonProLage, GewichtBasisNetto, GewichtBasisBrutto)
VALUES (1, 340123450000000013, 2026, 1, 'K-100', 0, 'Bergkäse 500 g', 40, 0, 40, 'Stk', 'Stk', 0, 12, 0.5, 0.55)
GO
INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 340123450000000013, 2026, 1, 'C1', 40)
GO
INSERT INTO abaPalettenLadungstraeger (Mandant, Versandeinheit, BelegJahr, Ladungstraeger, Typ, Bezeichnung, Gewicht, Anzahl, AnzahlFaktor, Berechnungsart) VALUES (1, 340123450000000013, 2026, 'EURO', 0, 'Europalette', 25, 1, 1, 0)
GO
