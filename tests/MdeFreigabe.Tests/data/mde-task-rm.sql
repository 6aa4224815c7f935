-- Seed for TASK-12 (VerarbeitungMdeRueckmeldungen), on top of mdefreigabe-seed.sql: production order 7001 with its
-- operation position 1 (MONT at work place AP1) that the queued time feedback 2612180001 names, the capture user mde1
-- who started and ended it, and a feedback of 7001 that failed yesterday (Status 1) for the error reset.
DELETE FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID = 7001
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt)
VALUES (7001, 1, 0, 2026, 7001, 'A-100', 'Schraube M6', 'SCHRAUBE', 10, 10, 0, '2026-12-18', '2026-12-22', -1, 0, 0, 1, 'EF', -1, -1, '')
GO
DELETE FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND BelID = 7001
GO
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Matchcode, Menge, MengeNKS, Umrechnungsfaktor, IstEinmalmenge, Preis, Lagermengeneinheit, Sollmenge, Fertigungmenge, Istmenge, AuspraegungID, PlatzID, Materialteileart, Ruestzeittext, Stueckzeittext, Schwund, Schwundart, Leistungsgrad, Aktiv, Bedarfstermin)
VALUES (1, 7001, 1, 1, 'AG', 'MONT', 'MONTAGE', 1, 2, 1, 0, 0, 'Stk', 10, 10, 0, 0, 0, '', '0:30', '0:06', 0, 'P', 100, -1, '2026-12-18')
GO
DELETE FROM ELBELORPpsFaBelegeAGPositionen WHERE Mandant = 1 AND BelID = 7001
GO
INSERT INTO ELBELORPpsFaBelegeAGPositionen (BelAGPosID, Mandant, BelID, BelPosID, Position, RessourceTypAG, RessourceNummerAg, Matchcode, Leistungsgrad)
VALUES (7101, 1, 7001, 1, 1, 1, 'AP1', 'MONTAGE', 100)
GO
DELETE FROM abaMdeUser WHERE UserName = 'mde1'
GO
INSERT INTO abaMdeUser (UserName, Description, Aktiv, Sprache, Mitarbeiternummer) VALUES ('mde1', 'Produktion 1', -1, 'DE', '100')
GO
UPDATE abaMdeRueckMeldungen SET MdeErfasserStart = 'mde1', MdeErfasserEnde = 'mde1', Arbeitsplatznummer = 'AP1', Leistungsgrad = 1 WHERE MdeRueckMeldungID = 2612180001
GO
INSERT INTO abaMdeRueckMeldungen (Mandant, MdeRueckMeldungID, ReferenzBelID, ReferenzBelPosID, MachineID, Typ, Mitarbeiternummer, Arbeitsplatznummer, MdeErfasserStart, MdeErfasserEnde, DatumZeitStart, DatumZeitEnde, Menge, MengeGut, IstEnde, Leistungsgrad, Status, MdeFehler, StatusDatum)
VALUES (1, 2612180002, 7001, 1, 'MDE01', 1, '100', 'AP1', 'mde1', 'mde1', DATEADD(day, -1, GETDATE()), DATEADD(day, -1, GETDATE()), 1, 1, 0, 1, 1, 'Zeitüberschreitung', DATEADD(day, -1, GETDATE()))
GO
