-- VERF-05/06 on top of verf-seed.sql + verf-128-seed.sql: customer D100 has no delivery days of its own and prints its
-- resource lists in English; lead days 3 for every postal code and shipping type; A-100's resource lists: V1 for every
-- language, V-EN for English (both released).
UPDATE ELBELORKontokorrent SET USER_AnlieferungTage = 0, USER_SpracheRessListe = 'EN' WHERE Mandant = 1 AND Kto = 'D100'
GO
INSERT INTO abaVerfuegbarkeitVorlauftage (Mandant, Plz, Versand, Vorlauftage) VALUES (1, '*', '*', 3)
GO
INSERT INTO ELBELORPpsRessourcenKopf (Mandant, Artikelnummer, Variante, AuspraegungID, [Status], Bezeichnung1) VALUES (1, 'A-100', 'V1', 0, 'G', 'Schraube M8'), (1, 'A-100', 'V-EN', 0, 'G', 'Schraube M8 (EN)')
GO
INSERT INTO abaVerfuegbarkeitRessourcenKopfSprachen (Mandant, Artikelnummer, AuspraegungID, Variante, Sprache) VALUES (1, 'A-100', 0, 'V1', '*'), (1, 'A-100', 0, 'V-EN', 'EN')
GO
