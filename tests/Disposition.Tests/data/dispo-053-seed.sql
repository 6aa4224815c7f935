-- Seed for 053's macros and screens (on top of dispo-seed.sql and dispo-052-seed.sql): the user sa's working row of the
-- loaf D-200 (a production article) marked changed with 100 pieces to make, due 2027-01-19.
DELETE FROM abaDisArtikelStatistikBenutzer WHERE Mandant = 1 AND Artikelnummer = 'D-200'
GO
INSERT INTO abaDisArtikelStatistikBenutzer (ConnId, Mandant, Artikelnummer, AuspraegungID, Standort, Benutzer, Disponieren, DisponierenRahmen,
                                            SollStart, SollEnde, IstGeaendert, Bearbeitet) VALUES
 (1, 1, 'D-200', 0, 'ohne', 'sa', 100, 0, '2027-01-15', '2027-01-19', -1, 0)
GO
-- the loaf's bill of resources (variant 1, released): 0.6 kg flour D-100
DELETE FROM ELBELORPpsRessourcenKopf WHERE Mandant = 1 AND Artikelnummer = 'D-200'
GO
INSERT INTO ELBELORPpsRessourcenKopf (Mandant, Artikelnummer, Variante, AuspraegungID, [Status], Bezeichnung1, Bezeichnung2, Matchcode, DimText, Zeichnungsnummer, Memo, LosVon, LosBis)
VALUES (1, 'D-200', '1', 0, 'G', 'Mischbrot 1 kg', '', 'Brot 1 kg', '', '', '', 1, 10000)
GO
DELETE FROM ELBELORPpsRessourcenPositionen WHERE Mandant = 1 AND Artikelnummer = 'D-200'
GO
INSERT INTO ELBELORPpsRessourcenPositionen (Mandant, Artikelnummer, Variante, AuspraegungIDKopf, Position, RessourceTyp, RessourceNummer, AuspraegungID, Menge)
VALUES (1, 'D-200', '1', 0, 1, 'MA', 'D-100', 0, 0.6)
GO
