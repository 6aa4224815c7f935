-- PPS-08 short lines (084/085), on top of pps-ve-seed.sql: P-100 is a pallet
-- article, the finished goods are received with the total completion (59012 = 2) on the order's place PR-01, and the
-- order's 14 pieces are made, of which pallet 7001 holds 9. Order 1001 (structure 77) makes the sub-assembly FA 1003,
-- 12 x P-200 (a pallet article too) for PR-02, where no pallet stands; sub-assemblies are completed with the order's
-- share (59013 = 2).
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft IN (59012, 59013);
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 59012, 0, '*', '2'), (1, 59013, 0, '*', '2');
UPDATE ELBELORPpsFaBelege SET StrukturID = 77, Sollmenge = 14, Fertigungmenge = 14, Istmenge = 14 WHERE Mandant = 1 AND BelID = 1001;
INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung) VALUES ('PR', 1, 'Produktion');
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (3, 1, 'PR', 'PR-02', 'Produktion 02', 0);
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, Aktiv, IstGeloescht) VALUES (1, 7001, 2026, 7001, -1, 2, -1, 0);
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Menge, MengeBasis) VALUES (1, 7001, 2026, 1, 'P-100', 0, 9, 9);
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Lagerplatzzuordnung, Chargenpflicht, Nachweispflicht, PlatzID, Entnahmeverfahren, Aktiv, IstFertigungsartikel, USER_IstPalettenArtikel)
VALUES ('P-200', 1, 'Baugruppe', 'BAUGRUPPE', 'Stk', 2, 'Stk', 2, 1, -1, -1, 0, 0, 3, '', -1, -1, -1);
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, MittlererEK, LetzterEK, KalkulatorischerEK) VALUES ('P-200', 1, 0, 0, 0, 0);
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt)
VALUES (1003, 1, 77, 2026, 1003, 'P-200', 'Baugruppe', 'BAUGRUPPE', 12, 12, 0, '2026-12-16', '2026-12-17', 0, 0, 0, 3, 'EF', -1, 0, '');
