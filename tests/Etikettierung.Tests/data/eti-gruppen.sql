-- 063 (ETI-17): the labels' articles in one article group (default label counts are set per group/article range)
INSERT INTO ELBELORArtikelgruppen (Mandant, Hauptartikelgruppe, VaterArtikelgruppe, Artikelgruppe, Bezeichnung) VALUES (1, 'ETI', 'ETI', 'ETI', 'Etiketten')
GO
UPDATE ELBELORArtikel SET Artikelgruppe = 'ETI', Hauptartikelgruppe = 'ETI', Vaterartikelgruppe = 'ETI' WHERE Mandant = 1
GO
