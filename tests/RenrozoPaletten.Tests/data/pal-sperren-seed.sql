-- RNZ-20 (lock a pallet, 087 macro ChargeVersandeinheitSperren): batch K-100/C7 has a special release (4); pallet
-- 340123450000001038 (2026, released: 3) holds 15 pieces of it on bin 1. Load after pal-seed.sql.
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus, USER_ErstelltDatum) VALUES (1, 'K-100', 0, 'C7', '2026-12-31', 4, '2026-12-18 12:00:00')
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht, BewegungsId) VALUES (1, 340123450000001038, 2026, 103, -1, 1, 3, -1, 0, 3)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, MengeArt, MengeBasis) VALUES (1, 340123450000001038, 2026, 1, 'K-100', 0, 15, 0, 15)
GO
INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 340123450000001038, 2026, 1, 'C7', 15)
GO
