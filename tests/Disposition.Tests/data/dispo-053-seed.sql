-- Seed for 053's macros and screens (on top of dispo-seed.sql and dispo-052-seed.sql): the user sa's working row of the
-- loaf D-200 (a production article) marked changed with 100 pieces to make (or sell), due 2027-01-19.
DELETE FROM abaDisArtikelStatistikBenutzer WHERE Mandant = 1 AND Artikelnummer = 'D-200'
GO
INSERT INTO abaDisArtikelStatistikBenutzer (ConnId, Mandant, Artikelnummer, AuspraegungID, Standort, Benutzer, Disponieren, DisponierenRahmen,
                                            SollStart, SollEnde, Liefertermin, IstGeaendert, Bearbeitet) VALUES
 (1, 1, 'D-200', 0, 'ohne', 'sa', 100, 0, '2027-01-15', '2027-01-19', '2027-01-19', -1, 0)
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
-- the framework contract's user field "location" (052 RahmenvertragBuildEngine finds the planning row again by it)
ALTER TABLE ELBELORRahmenvertrag ADD USER_Standort varchar(255) NULL
GO
DELETE FROM USysClassFields WHERE Class = 'Rahmenvertrag' AND Field = 'USER_Standort'
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
 ('Rahmenvertrag', 'USER_Standort', 1, 'Standort', 255, -1, 0, 0, 0)
GO
-- DISPO-06: the location's default customer (the branch shop D-500) and the sales document kind "order confirmation"
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'D-500'
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, IstGesperrt, Aktiv) VALUES ('D-500', 'D', 1, 'Filiale Markt', 0, -1)
GO
UPDATE abaStandorte SET DefaultKunde = 'D-500' WHERE Mandant = 1 AND Standort = 'ohne'
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VVA'
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung) VALUES ('VVA', 'Auftragsbestätigung')
GO
