-- Test data of the capture extras (user fields, memo, photos, signature; article search, position list/details):
-- a stock-movement type EXS that asks for a header user field and a signature on save, its user field on the
-- documents (ERP user field of class MDE-Beleg and its column), an article EX-1 and a bin EX-01.
-- The EX types belong to no display group, so the user's document-type list stays as it is; the tests tap them by Kennzeichen.
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, MitUnterschrift)
VALUES ('EXS', 'Extras Einlagerung', -1, 1, 0, -1, NULL, 3, 0, -1)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('MDE-Beleg', 'USER_EXLieferschein', 10, 'Lieferschein', 255, -1, 0, 0, 0)
GO
ALTER TABLE abaMdeBelege ADD USER_EXLieferschein varchar(255) NULL
GO
INSERT INTO abaMdeBelegartenUserFields (Mandant, Kennzeichen, Class, Field, Aktiv, Sortierung, AnzeigeModus, AnzahlZeilen) VALUES (1, 'EXS', 'MDE-Beleg', 'USER_EXLieferschein', -1, 1, 8, 1)
GO
-- and a position user field with a list of values that EXS asks for when the article is entered
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode, ComboBoxSource) VALUES ('MDE-Belegposition', 'USER_EXHinweis', 10, 'Hinweis', 255, -1, 0, 0, 1, 'Ecke beschädigt;Nass')
GO
ALTER TABLE abaMdeBelegePositionen ADD USER_EXHinweis varchar(255) NULL
GO
INSERT INTO abaMdeBelegartenUserFields (Mandant, Kennzeichen, Class, Field, Aktiv, Sortierung, AnzeigeModus, AnzahlZeilen) VALUES (1, 'EXS', 'MDE-Belegposition', 'USER_EXHinweis', -1, 1, 2, 1)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Aktiv, Artikelgruppe, Lagerfuehrung)
VALUES ('EX-1', 1, 'Extras Mutter M6', 'EXTRAS MUTTER', 'Stk', 'Stk', 'Stk', 0, 0, 0, -1, 'KLEIN', -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('EX-1', 1, 0, '4000000009101')
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (6101, 1, 'HL', 'EX-01', 'Extras 01', 0)
GO
-- A stock-movement type EXP referring to purchase documents (its header info shows the header user field) and a second
-- article EX-2 (position list, details, article search, header info).
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, Referenzfeld, MengenVorschlagModus)
VALUES ('EXP', 'Extras Positionen', -1, 1, 0, -1, NULL, 3, 0, 'EK', 8)
GO
-- its article list suggests 95 of EX-2 (quantity suggestion from the type's articles, MengenVorschlagModus 8)
INSERT INTO abaMdeBelegartenArtikel (ID, Mandant, Kennzeichen, Artikelnummer, AuspraegungID, Mengenvorschlag, Aktiv) VALUES (9101, 1, 'EXP', 'EX-2', 0, 95, -1)
GO
INSERT INTO abaMdeBelegartenUserFields (Mandant, Kennzeichen, Class, Field, Aktiv, Sortierung, AnzeigeModus, AnzahlZeilen) VALUES (1, 'EXP', 'MDE-Beleg', 'USER_EXLieferschein', -1, 1, 1, 1)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Aktiv, Artikelgruppe, Lagerfuehrung)
VALUES ('EX-2', 1, 'Extras Scheibe M6', 'EXTRAS SCHEIBE', 'Stk', 'Stk', 'Stk', 0, 0, 0, -1, 'KLEIN', -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('EX-2', 1, 0, '4000000009118')
GO
-- A stock-movement type EXM that offers the bin's stock for a multiple article choice after the bin (ArtikelZuLagerplatzModus 1),
-- and the stock of bin EX-01: 10 x EX-1, 20 x EX-2.
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, ArtikelZuLagerplatzModus)
VALUES ('EXM', 'Extras Mehrfachwahl', -1, 1, 0, -1, NULL, 3, 0, 1)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 6101, 6101, 'EX-1', 0, NULL, 10)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 6102, 6101, 'EX-2', 0, NULL, 20)
GO
