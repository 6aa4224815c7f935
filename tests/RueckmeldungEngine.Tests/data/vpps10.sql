-- VPPS-10 (188 production feedback engine): a production order FA 1001 for 10 x P-100 made from 2 x M-200 each
-- (material on bin HL-01, 100 in stock) and operation MONT at work place AP1; the product goes to bin PR-01.
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('P-100', 'M-200');
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Lagerplatzzuordnung, Chargenpflicht, Nachweispflicht, PlatzID, Entnahmeverfahren, Aktiv, IstFertigungsartikel)
VALUES ('P-100', 1, 'Produkt', 'PRODUKT', 'Stk', 2, 'Stk', 2, 1, -1, -1, 0, 0, 2, '', -1, -1),
       ('M-200', 1, 'Material', 'MATERIAL', 'Stk', 2, 'Stk', 2, 1, -1, -1, 0, 0, 1, '', -1, 0);
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer IN ('P-100', 'M-200');
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, MittlererEK, LetzterEK, KalkulatorischerEK)
VALUES ('P-100', 1, 0, 0, 0, 0), ('M-200', 1, 0, 1.5, 1.5, 1.5);
DELETE FROM ELBELORLagerplaetze WHERE Mandant = 1 AND PlatzID IN (1, 2);
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt)
VALUES (1, 1, 'HL', 'HL-01', 'Hauptlager 01', 0), (2, 1, 'PR', 'PR-01', 'Produktion 01', 0);
DELETE FROM ELBELORLagerplatzbestaende WHERE Mandant = 1;
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 1001, 1, 'M-200', 0, '', 100);
-- the movement types production books: ZF receipt from production, EF withdrawal for production
DELETE FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart IN ('ZF', 'EF');
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'ZF', 'Zugang Fertigung', 1), (1, 'EF', 'Entnahme Fertigung', -1);
DELETE FROM ELBELORPpsArbeitsplaetze WHERE Mandant = 1;
INSERT INTO ELBELORPpsArbeitsplaetze (Arbeitsplatznummer, Mandant, Bezeichnung1, Matchcode, Aktiv, Pausenabzug, KostensatzRuesten, KostensatzBetrieb) VALUES ('AP1', 1, 'Montage', 'MONTAGE', -1, 0, 40, 60);
DELETE FROM ELBELORMitarbeiter WHERE Mandant = 1 AND Nummer = 'M1';
INSERT INTO ELBELORMitarbeiter (Mandant, Nummer, Name, Matchcode, Aktiv, Pausenabzug, KostensatzRuesten, KostensatzBetrieb) VALUES (1, 'M1', 'Werker', 'WERKER', -1, 0, 30, 30);
DELETE FROM ELBELORMandantenPerioden WHERE Mandant = 1 AND Jahr = 2026;
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende, Gesperrt) VALUES (1, 2026012, 2026, 12, '2026-12-01', '2026-12-31 23:59:59', 0);
DELETE FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID = 1001;
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt)
VALUES (1001, 1, 0, 2026, 1001, 'P-100', 'Produkt', 'PRODUKT', 10, 10, 0, '2026-12-18', '2026-12-22', 0, 0, 0, 2, 'EF', -1, 0, '');
DELETE FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND BelID = 1001;
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Matchcode, Menge, MengeNKS, Umrechnungsfaktor, IstEinmalmenge, Preis, Lagermengeneinheit, Sollmenge, Fertigungmenge, Istmenge, AuspraegungID, PlatzID, Materialteileart, Ruestzeittext, Stueckzeittext, Schwund, Schwundart, Leistungsgrad, Aktiv, Bedarfstermin)
VALUES (2001, 1001, 1, 1, 'MA', 'M-200', 'MATERIAL', 2, 2, 1, 0, 1.5, 'Stk', 20, 20, 0, 0, 1, 'LA', '', '', 0, 'P', 100, -1, '2026-12-18'),
       (2002, 1001, 1, 2, 'AG', 'MONT', 'MONTAGE', 1, 2, 1, 0, 0, 'Stk', 10, 10, 0, 0, 0, '', '0:30', '0:06', 0, 'P', 100, -1, '2026-12-18');
DELETE FROM ELBELORPpsFaBelegeAGPositionen WHERE Mandant = 1 AND BelID = 1001;
INSERT INTO ELBELORPpsFaBelegeAGPositionen (BelAGPosID, Mandant, BelID, BelPosID, Position, RessourceTypAG, RessourceNummerAg, Matchcode, Leistungsgrad)
VALUES (4002, 1, 1001, 2002, 1, 1, 'AP1', 'MONTAGE', 100);
-- FA 1002 (released): operation AG 3001 at work place AP1 consuming 1 x M-200 (position 3002) per unit, for the
-- collective feedback (Sammelrueckmeldung) of work place AP1.
DELETE FROM ELBELORPpsFaBelege WHERE Mandant = 1 AND BelID = 1002;
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt)
VALUES (1002, 1, 0, 2026, 1002, 'P-100', 'Produkt', 'PRODUKT', 5, 5, 0, '2026-12-18', '2026-12-22', 0, 0, 0, 2, 'EF', -1, -1, '');
DELETE FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND BelID = 1002;
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Matchcode, Menge, MengeNKS, Umrechnungsfaktor, IstEinmalmenge, Preis, Lagermengeneinheit, Sollmenge, Fertigungmenge, Istmenge, AuspraegungID, PlatzID, Materialteileart, Ruestzeittext, Stueckzeittext, Schwund, Schwundart, Leistungsgrad, Aktiv, Bedarfstermin, BelPosIdAP, Sollstarttermin)
VALUES (3001, 1002, 1, 1, 'AG', 'MONT', 'MONTAGE', 1, 2, 1, 0, 0, 'Stk', 5, 5, 0, 0, 0, '', '0:15', '0:05', 0, 'P', 100, -1, '2026-12-18', 0, '2026-12-18'),
       (3002, 1002, 1, 2, 'MA', 'M-200', 'MATERIAL', 1, 2, 1, 0, 1.5, 'Stk', 5, 5, 0, 0, 1, 'LA', '', '', 0, 'P', 100, -1, '2026-12-18', 3001, '2026-12-18');
DELETE FROM ELBELORPpsFaBelegeAGPositionen WHERE Mandant = 1 AND BelID = 1002;
INSERT INTO ELBELORPpsFaBelegeAGPositionen (BelAGPosID, Mandant, BelID, BelPosID, Position, RessourceTypAG, RessourceNummerAg, Matchcode, Leistungsgrad)
VALUES (4001, 1, 1002, 3001, 1, 1, 'AP1', 'MONTAGE', 100);
-- P-100 splits into P-100A and P-100B (article split of a finished-goods receipt)
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('P-100A', 'P-100B');
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Lagerplatzzuordnung, Chargenpflicht, Nachweispflicht, PlatzID, Entnahmeverfahren, Aktiv)
VALUES ('P-100A', 1, 'Produkt Teil A', 'TEIL A', 'Stk', 2, 'Stk', 2, 1, -1, -1, 0, 0, 2, '', -1),
       ('P-100B', 1, 'Produkt Teil B', 'TEIL B', 'Stk', 2, 'Stk', 2, 1, -1, -1, 0, 0, 2, '', -1);
DELETE FROM ELBELORPpsArtikelSplit WHERE Mandant = 1 AND ArtikelnummerQuelle = 'P-100';
INSERT INTO ELBELORPpsArtikelSplit (ArtikelnummerQuelle, Mandant, AuspraegungIDQuelle, SplitIndex, ArtikelnummerSplit, AuspraegungIDSplit)
VALUES ('P-100', 1, 0, 1, 'P-100A', 0), ('P-100', 1, 0, 2, 'P-100B', 0);
