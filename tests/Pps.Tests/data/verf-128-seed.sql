-- VERF-04…06 (128's service calls on order confirmation 1 of verf-seed.sql): the user fields the availability dialog reads
UPDATE ELBELORArtikel SET USER_Nachlieferung = 0, USER_AnnahmeschlussWochentag = 0 WHERE Artikelnummer = 'A-100'
GO
-- the article's fields as the ERP registers them for class "Artikel" (109's ArtikelItem reads them by it)
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode)
VALUES ('Artikel', 'USER_Nachlieferung', 2, 'Nachlieferung', 2, -1, 0, 0, 0), ('Artikel', 'USER_AnnahmeschlussWochentag', 2, 'AnnahmeschlussWochentag', 2, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode)
VALUES ('Kontokorrent', 'USER_SpracheRessListe', 10, 'SpracheRessListe', 10, -1, 0, 0, 0), ('Kontokorrent', 'USER_Teilmengenlieferung', 2, 'Teilmengenlieferung', 2, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode)
VALUES ('Kontokorrent', 'USER_AnlieferungTage', 2, 'AnlieferungTage', 2, -1, 0, 0, 0), ('Kontokorrent', 'USER_Nachlieferung', 2, 'Nachlieferung', 2, -1, 0, 0, 0)
GO
UPDATE ELBELORKontokorrent SET USER_AnlieferungTage = 2, USER_Nachlieferung = 0 WHERE Kto = 'D100'
GO
