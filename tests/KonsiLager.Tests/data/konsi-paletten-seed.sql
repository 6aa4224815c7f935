-- KONSI-03 (072), load after konsi-seed.sql: D100's Konsi entry handles pallets and transfers with movement type KU;
-- position 201 of delivery note 2 (36 x A-100 from HL-01) is shipped on pallet 340123450000009017 (year 2026, on HL-01).
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'KU', 'Umbuchung Konsilager', 0)
GO
UPDATE abaKonsiLagerAdresse SET HandlePaletten = 1, LagerBewegungsart = 'KU' WHERE Mandant = 1 AND Konto = 'D100'
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 340123450000009017, 2026, 901, -1, 1, 3, -1, 0)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, MengeArt, MengeBasis) VALUES (1, 340123450000009017, 2026, 1, 'A-100', 0, 36, 0, 36)
GO
INSERT INTO abaVKPaletten (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 2, 201, 0, 340123450000009017, 2026, 901, -1, 1, 3, -1, 0)
GO
INSERT INTO abaVKPalettenPos (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, MengeArt, MengeBasis) VALUES (1, 2, 201, 0, 340123450000009017, 2026, 1, 'A-100', 0, 36, 0, 36)
GO
-- the pallets' correction transfer movement type IU; the pallet's 36 pieces stand on HL-01
UPDATE ELBELORLagerplatzbestaende SET Bestand = 36 WHERE Mandant = 1 AND PlatzID = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'IU', 'Umbuchung Palette', 0)
GO
