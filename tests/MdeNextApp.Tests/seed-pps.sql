-- Production feedback (APP-09): production order 9201 makes 20 x PPS-F1 (5 reported) from 40 x PPS-M1 (8 issued,
-- 2 of them reported as cutting waste, type 7) on bin PPS-01; order 9202 is planned but not released yet.
-- Document types against production orders: PPSF books output into stock, PPSM books material out, PPSO records
-- online production (started by hand, mode 7). mde1 may use them at the production workstation PPS1; at AP1 they
-- are forbidden to mde1, so its document-type list there stays UM, WE.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, DezimalstellenLager, Lagerfuehrung, IstFertigungsartikel, Aktiv)
VALUES ('PPS-F1', 1, 'Rahmen geschweißt', 'RAHMEN', 'Stk', 'Stk', 'Stk', 0, 0, -1, -1, -1)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, DezimalstellenLager, Lagerfuehrung, IstFertigungsartikel, Aktiv)
VALUES ('PPS-M1', 1, 'Vierkantrohr', 'ROHR', 'Stk', 'Stk', 'Stk', 0, 0, -1, 0, -1)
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
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Belegjahr, Belegnummer, Artikelnummer, AuspraegungID, Matchcode, Fertigungmenge, Istmenge, PlatzID, IstEingelastet, IstBeendet)
VALUES (9202, 1, 2026, 9202, 'PPS-F1', 0, 'FA Rahmen geplant', 10, 0, 9101, 0, 0)
GO
INSERT INTO abaMdeArbeitsplaetze (Mandant, Arbeitsplatz, Matchcode, Aktiv) VALUES (1, 'PPS1', 'Fertigung', -1)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, VorschlagLagerplatz)
VALUES ('PPSF', 'Fertigmeldung', -1, -1, 1, 0, -1, 1, 3, 2, -1)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, MengenVorschlagModus)
VALUES ('PPSM', 'Materialentnahme', -1, -1, -1, 0, -1, 1, 3, 0, 2)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus, OnlineProduktionModus)
VALUES ('PPSO', 'Online-Produktion', -1, -1, 1, 0, -1, 1, 3, 0, 7)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv, SecurityLevel) VALUES (1, 'PPSF', 'mde1', 'AP1', -1, 2)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv, SecurityLevel) VALUES (1, 'PPSM', 'mde1', 'AP1', -1, 2)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv, SecurityLevel) VALUES (1, 'PPSO', 'mde1', 'AP1', -1, 2)
GO
