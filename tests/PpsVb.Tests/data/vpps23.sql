-- Company 1 for VPPS-02/03/06 (021), after vpps21.sql.
-- VPPS-06/02: the stock of main warehouse HL (bin HL-01: 100 x M-200, pallet 1101 holds 50 of them) is kept historically
INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung, USER_HistLagerbestaendeSpeichern) SELECT 'HL', 1, 'Hauptlager', -1 WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerorte WHERE Mandant = 1 AND Lagerkennung = 'HL')
GO
UPDATE ELBELORLagerplatzbestaende SET Lagerkennung = (SELECT ELBELORLagerplaetze.Lagerkennung FROM ELBELORLagerplaetze WHERE ELBELORLagerplaetze.Mandant = ELBELORLagerplatzbestaende.Mandant AND ELBELORLagerplaetze.PlatzID = ELBELORLagerplatzbestaende.PlatzID) WHERE Mandant = 1
GO
-- VPPS-02: the movement types of the stock update (021 resources): AM withdrawal, ZM receipt
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) SELECT 1, 'AM', 'Abgang Materialverbrauch', -1 WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'AM')
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) SELECT 1, 'ZM', 'Zugang Materialkorrektur', 1 WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'ZM')
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt)
VALUES (1201, 1, 0, 2026, 1201, 'P-100', 'Produkt', 'PRODUKT', 10, 10, 0, '2026-12-21', '2026-12-23', 0, 0, 0, 2, 'EF', -1, 0, ''),
       (1202, 1, 0, 2026, 1202, 'M-200', 'Material', 'MATERIAL', 4, 4, 0, '2026-12-18', '2026-12-20', 0, 0, 0, 1, 'EF', -1, 0, ''),
       (1203, 1, 0, 2026, 1203, 'M-200', 'Material', 'MATERIAL', 6, 6, 0, '2026-12-18', '2026-12-20', 0, 0, 0, 1, 'EF', -1, 0, '')
GO
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, BelIDNachfolger, RessourceTyp, RessourceNummer, Matchcode, Menge, MengeNKS, Umrechnungsfaktor, IstEinmalmenge, Preis, Lagermengeneinheit, Sollmenge, Fertigungmenge, Istmenge, AuspraegungID, PlatzID, Materialteileart, Ruestzeittext, Stueckzeittext, Schwund, Schwundart, Leistungsgrad, Aktiv, Bedarfstermin, USER_MitUnterAuftragZusammenfassen)
VALUES (5201, 1201, 1, 1, 1202, 'UA', 'M-200', 'MATERIAL', 1, 2, 1, 0, 1.5, 'Stk', 4, 4, 0, 0, 1, 'EF', '', '', 0, 'P', 100, -1, '2026-12-21', -1),
       (5202, 1201, 1, 2, 1203, 'UA', 'M-200', 'MATERIAL', 1, 2, 1, 0, 1.5, 'Stk', 6, 6, 0, 0, 1, 'EF', '', '', 0, 'P', 100, -1, '2026-12-21', -1)
GO
-- VPPS-06: internal order 801 (5 x P-100, delivery 2026-12-28) to be taken over into a production order
INSERT INTO ELBELORIFAuftraege (Mandant, BelID, Artikelnummer, AuspraegungID, Bezeichnung1, MengeBasis, MengeBasisEinheit, Liefertermin) VALUES (1, 801, 'P-100', 0, 'Produkt', 5, 'Stk', '2026-12-28')
GO
