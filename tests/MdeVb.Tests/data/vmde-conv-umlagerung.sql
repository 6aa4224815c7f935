-- Seed for 015's picking area transfer (VMDE-11, MdeKommLagerUmlagerungsBelege): stores UQ (area NACHSCHUB, 30 pieces
-- of U-200 on its base place 61) and UZ (area KOMMI, base place 62, 2 pieces); a sales demand of 12 pieces of U-200 due
-- 2026-12-21 (ELBELORDispoArtikel, negative = outflow); MDE target document type C-UM.
DELETE FROM ELBELORArtikelgruppen WHERE Mandant = 1 AND Artikelgruppe = 'UMLAG'
GO
INSERT INTO ELBELORArtikelgruppen (Mandant, Hauptartikelgruppe, VaterArtikelgruppe, Artikelgruppe, Bezeichnung) VALUES (1, 'UMLAG', 'UMLAG', 'UMLAG', 'Umlagerung')
GO
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer = 'U-200'
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Artikelgruppe, Basismengeneinheit, DezimalstellenBasis, Verkaufsmengeneinheit, DezimalstellenVK, UmrechnungsfaktorVK, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Aktiv)
VALUES ('U-200', 1, 'Mutter M6', 'Mutter M6', 'UMLAG', 'Stk', 0, 'Stk', 0, 1, 'Stk', 0, 1, -1, -1)
GO
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer = 'U-200'
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('U-200', 1, 0)
GO
DELETE FROM ELBELORLagerorte WHERE Mandant = 1 AND Lagerkennung IN ('UQ', 'UZ')
GO
INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung, IstSperrlager, IstWELager, IstHauptWELager, Aktiv, USER_MdeKomBereich, USER_MdeKomPrio)
VALUES ('UQ', 1, 'Nachschublager', 0, 0, 0, -1, 'NACHSCHUB', 1), ('UZ', 1, 'Kommissionierlager Halle 2', 0, 0, 0, -1, 'KOMMI', 1)
GO
DELETE FROM ELBELORLagerplaetze WHERE Mandant = 1 AND PlatzID IN (61, 62)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur)
VALUES (61, 1, 'UQ', 0, 0, 0, 0, 'UQ', 'Nachschublager', 0, 0), (62, 1, 'UZ', 0, 0, 0, 0, 'UZ', 'Kommissionierlager Halle 2', 0, 0)
GO
DELETE FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND Artikelnummer = 'U-200'
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand, Lagerkennung) VALUES (1, 961, 61, 'U-200', 0, 30, 'UQ'), (1, 962, 62, 'U-200', 0, 2, 'UZ')
GO
DELETE FROM ELBELORDispoArtikel WHERE Mandant = 1 AND Artikelnummer = 'U-200'
GO
INSERT INTO ELBELORDispoArtikel (Mandant, Artikelnummer, AuspraegungID, BelPosID, Type, Liefertermin, Menge) VALUES (1, 'U-200', 0, 9601, 0, '2026-12-21', -12)
GO
DELETE FROM abaMdeBelegarten WHERE Kennzeichen = 'C-UM'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung)
VALUES ('C-UM', 'Umlagerung Kommissionierbereich', -1, -1, -1, 22, 'LU', 0)
GO
