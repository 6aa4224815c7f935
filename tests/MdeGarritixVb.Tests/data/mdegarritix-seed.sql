-- Seed for 156's GARRITIX handler (list 144, production order events): production order 7001 and two MDE target
-- documents for production orders 7001 and 7002.
DELETE FROM ELBELORPpsFaBelege WHERE BelID = 7001
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Fertigungsart, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Aktiv, IstBeendet) VALUES (7001, 1, 7001, 2026, 7001, 'A-100', 'EF', 10, 10, 0, '2026-12-18', -1, 0)
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'ERP'
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, ReferenzTyp, Belegjahr)
VALUES ('ERP', 1, 0, 2612180101, 'PPS', 'Produktion Soll', '2026-12-18', 'sa', 0, -1, 0, 0, 0, '7001', 7001, 'FA', 2026)
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, ReferenzTyp, Belegjahr)
VALUES ('ERP', 1, 0, 2612180102, 'PPS', 'Produktion Soll', '2026-12-18', 'sa', 0, -1, 0, 0, 0, '7002', 7002, 'FA', 2026)
GO
