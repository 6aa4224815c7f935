-- Inventory count (APP-08) and special documents (APP-10), tests InventurJobTests: article INV-1 (stock-kept),
-- bins INV-01 and INV-03 (on count list 9401) and INV-02 (not on it) in stock location HL, count list 9401 "Inventur INV",
-- document types INV (inventory, count lists from view abavwInvZaehllisten, one document after the other on the
-- count list chosen first: MultiBelegModus 2) and INVS (special document).
-- Both types sit in tile group 1 (Lager) of mde1 at AP1, beside UM and WE.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, DezimalstellenLager, Chargenpflicht, Nachweispflicht, Aktiv, Lagerfuehrung, Artikelgruppe)
VALUES ('INV-1', 1, 'Zählartikel', 'ZAEHLARTIKEL', 'Stk', 'Stk', 'Stk', 0, 0, 0, 0, -1, -1, 'KLEIN')
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('INV-1', 1, 0, '4000000094011')
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (9401, 1, 'HL', 'INV-01', 'Inventur 01', 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (9402, 1, 'HL', 'INV-02', 'Inventur 02', 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (9403, 1, 'HL', 'INV-03', 'Inventur 03', 0)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 9401, 9401, 'INV-1', 0, NULL, 20)
GO
-- Count list 9401 with bins INV-01 and INV-03.
INSERT INTO KHKIVBelege (Zaehlliste, Jahr, Mandant, Zaehldatum, IstVerbucht, ZaehllisteID) VALUES ('Inventur INV', 2026, 1, '2026-12-31', 0, 9401)
GO
INSERT INTO abaMdeIVLagerplaetze (Mandant, ZaehllisteID, Jahr, PlatzID, Zaehlliste) VALUES (1, 9401, 2026, 9401, 'Inventur INV')
GO
INSERT INTO abaMdeIVLagerplaetze (Mandant, ZaehllisteID, Jahr, PlatzID, Zaehlliste) VALUES (1, 9401, 2026, 9403, 'Inventur INV')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstInventur, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, SollbelegView)
VALUES ('INV', 'Inventur', -1, -1, 1, 0, -1, 1, 3, 2, 'abavwInvZaehllisten')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstSonderBeleg, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus)
VALUES ('INVS', 'Sonderbeleg', -1, 1, 0, -1, 1, 3, 0)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'INV', 'mde1', 'AP1', -1)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'INVS', 'mde1', 'AP1', -1)
GO
