-- Production feedback (APP-09): production order 9201 makes 20 x PPS-F1 (5 reported) from 40 x PPS-M1 (8 issued,
-- 2 of them reported as cutting waste, type 7) on bin PPS-01. Two document types against production orders:
-- PPSF books output into stock, PPSM books material out. They sit in a display group that is not shown (the
-- document-type list of mde1 stays as it is) and reach mde1 as favourites.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, DezimalstellenLager, Lagerfuehrung, Aktiv)
VALUES ('PPS-F1', 1, 'Rahmen geschweißt', 'RAHMEN', 'Stk', 'Stk', 'Stk', 0, 0, -1, -1)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, DezimalstellenLager, Lagerfuehrung, Aktiv)
VALUES ('PPS-M1', 1, 'Vierkantrohr', 'ROHR', 'Stk', 'Stk', 'Stk', 0, 0, -1, -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('PPS-F1', 1, 0, NULL)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('PPS-M1', 1, 0, NULL)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (9101, 1, 'HL', 'PPS-01', 'Fertigung 01', 0)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 9101, 9101, 'PPS-M1', 0, NULL, 50)
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Belegjahr, Belegnummer, Artikelnummer, AuspraegungID, Matchcode, Projekt, Fertigungmenge, Istmenge, PlatzID, IstEingelastet, IstBeendet)
VALUES (9201, 1, 2026, 9201, 'PPS-F1', 0, 'FA Rahmen', 'P-PPS', 20, 5, 9101, -1, 0)
GO
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Matchcode, AuspraegungID, Fertigungmenge, Istmenge, MengeNKS, PlatzID, Materialteileart, Lagermengeneinheit)
VALUES (92011, 9201, 1, 1, 'MA', 'PPS-M1', 'ROHR', 0, 40, 8, 0, 9101, 'LA', 'Stk')
GO
INSERT INTO ELBELORPpsRueckmeldungen (Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge) VALUES (1, 'PPS-M1', 0, 9201, 92011, 7, 2)
GO
INSERT INTO abaMdeBelegartenAnzeigeGruppen (ID, Mandant, Matchcode, FarbeIdHex, SymbolTyp, AnzeigeIndex, Aktiv) VALUES (96, 1, 'Produktion', '#00AA00', 0, 9, 0)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, VorschlagLagerplatz)
VALUES ('PPSF', 'Fertigmeldung', -1, -1, 1, 0, -1, 96, 3, 0, -1)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, MengenVorschlagModus)
VALUES ('PPSM', 'Materialentnahme', -1, -1, -1, 0, -1, 96, 3, 0, 2)
GO
-- online production: output of a production article started by hand (mode 7), no target document
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, OnlineProduktionModus)
VALUES ('PPSO', 'Online-Produktion', -1, -1, 1, 0, -1, 96, 3, 0, 7)
GO
UPDATE ELBELORArtikel SET IstFertigungsartikel = -1 WHERE Mandant = 1 AND Artikelnummer = 'PPS-F1'
GO
INSERT INTO abaMdeBelegartenUserFavoriten (Mandant, Kennzeichen, UserName, Typ, SortierIndex) VALUES (1, 'PPSO', 'mde1', 0, 93)
GO
INSERT INTO abaMdeBelegartenUserFavoriten (Mandant, Kennzeichen, UserName, Typ, SortierIndex) VALUES (1, 'PPSF', 'mde1', 0, 91)
GO
INSERT INTO abaMdeBelegartenUserFavoriten (Mandant, Kennzeichen, UserName, Typ, SortierIndex) VALUES (1, 'PPSM', 'mde1', 0, 92)
GO
-- order 9202 is planned but not released (eingelastet) yet
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Belegjahr, Belegnummer, Artikelnummer, AuspraegungID, Matchcode, Fertigungmenge, Istmenge, PlatzID, IstEingelastet, IstBeendet)
VALUES (9202, 1, 2026, 9202, 'PPS-F1', 0, 'FA Rahmen geplant', 10, 0, 9101, 0, 0)
GO
