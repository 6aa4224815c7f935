-- RENROZO macros (098): the sales document types VLF (with shipping units) and VSD (without), user field
-- USER_MitVersandeinheiten; the pallet in stock of pal-seed.sql on transport unit NTE1. Load after pal-seed.sql.
INSERT INTO ELBELORVKBelegarten (Kennzeichen, USER_MitVersandeinheiten) VALUES ('VLF', -1)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, USER_MitVersandeinheiten) VALUES ('VSD', 0)
GO
INSERT INTO abaTransporteinheiten (Mandant, Transporteinheit, ErstelltDatum) VALUES (1, 'NTE1', '2026-12-17')
GO
UPDATE abaPaletten SET Transporteinheit = 'NTE1' WHERE Versandeinheit = 340123450000001014
GO
