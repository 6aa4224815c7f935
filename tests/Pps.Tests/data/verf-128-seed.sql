-- VERF-04…06 (128's service calls on order confirmation 1 of verf-seed.sql): the user fields the availability dialog reads
UPDATE ELBELORArtikel SET USER_Nachlieferung = 0, USER_AnnahmeschlussWochentag = 0 WHERE Artikelnummer = 'A-100'
GO
UPDATE ELBELORKontokorrent SET USER_AnlieferungTage = 2, USER_Nachlieferung = 0 WHERE Kto = 'D100'
GO
