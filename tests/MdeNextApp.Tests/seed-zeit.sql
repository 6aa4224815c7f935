-- Time recording (APP-11, APP-12): document types ZT (time per production order, mode 1) and ZTB (batch over
-- several orders, mode 3) for mde1 at AP1, two released production orders of article ZT-1 with an operation
-- position each, and the operation ZT-AG that a batch is started on. Employee 4711 (mde1) comes from the server seed.
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, ZeiterfassungModus, Aktiv, AnzeigeGruppe, MultiBelegModus)
VALUES ('ZT', 'Zeiterfassung', -1, 1, -1, 1, 0)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, ZeiterfassungModus, Aktiv, AnzeigeGruppe, MultiBelegModus)
VALUES ('ZTB', 'Zeiterfassung Sammel', -1, 3, -1, 1, 0)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'ZT', 'mde1', 'AP1', -1)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'ZTB', 'mde1', 'AP1', -1)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, DezimalstellenLager, Aktiv)
VALUES ('ZT-1', 1, 'Gehäuse', 'GEHAEUSE', 'Stk', 'Stk', 'Stk', 0, 0, -1)
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Belegjahr, Belegnummer, Artikelnummer, AuspraegungID, Matchcode, Projekt, Fertigungmenge, Istmenge, PlatzID, IstEingelastet, IstBeendet)
VALUES (7101, 1, 2026, 7101, 'ZT-1', 0, 'ZT Gehäuse A', 'ZT-P1', 10, 0, 10, -1, 0)
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Belegjahr, Belegnummer, Artikelnummer, AuspraegungID, Matchcode, Projekt, Fertigungmenge, Istmenge, PlatzID, IstEingelastet, IstBeendet)
VALUES (7102, 1, 2026, 7102, 'ZT-1', 0, 'ZT Gehäuse B', 'ZT-P2', 5, 0, 10, -1, 0)
GO
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, ArbeitsgangNummer, Matchcode, Menge)
VALUES (71011, 7101, 1, 1, 'AG', 'ZT-AG', 'ZT-AG', 'Schweißen', 10)
GO
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, ArbeitsgangNummer, Matchcode, Menge)
VALUES (71021, 7102, 1, 1, 'AG', 'ZT-AG', 'ZT-AG', 'Schweißen', 5)
GO
INSERT INTO ELBELORPpsArbeitsgaenge (Arbeitsgangnummer, Mandant, Bezeichnung1, Matchcode, Arbeitsplatznummer, Aktiv) VALUES ('ZT-AG', 1, 'Schweißen', 'SCHWEISSEN', 'M1', -1)
GO
-- ZTE: batch time recording with the orders chosen when the time ends (mode 4)
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, ZeiterfassungModus, Aktiv, AnzeigeGruppe, MultiBelegModus)
VALUES ('ZTE', 'Zeiterfassung Sammel Ende', -1, 4, -1, 1, 0)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'ZTE', 'mde1', 'AP1', -1)
GO
