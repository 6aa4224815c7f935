-- Production order 7001 (mdegarritix-seed.sql) planned in (eingelastet) with one material position, the automatic
-- PPS release switched on (250200461) with MDE document type PPS (250200463, a PPS target document type whose
-- material lines follow the order's material list, StuecklistenModusRL 1). The packing flags are user fields of the
-- order positions.
UPDATE ELBELORPpsFaBelege SET IstEingelastet = -1 WHERE Mandant = 1 AND BelID = 7001
GO
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('A-100', 'B-200')
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, Lagerfuehrung, DezimalstellenBasis, IstFertigungsartikel) VALUES ('A-100', 1, 'Schrank', 'A-100', 'Stk', 'Stk', 'Stk', -1, 0, -1)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, Lagerfuehrung, DezimalstellenBasis) VALUES ('B-200', 1, 'Brett', 'B-200', 'Stk', 'Stk', 'Stk', -1, 0)
GO
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer IN ('A-100', 'B-200')
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('A-100', 1, 0)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('B-200', 1, 0)
GO
DELETE FROM ELBELORPpsFaBelegePositionen WHERE Mandant = 1 AND BelID = 7001
GO
INSERT INTO ELBELORPpsFaBelegePositionen (BelPosID, BelID, Mandant, Position, RessourceTyp, RessourceNummer, Matchcode, Menge, Lagermengeneinheit, Sollmenge, Fertigungmenge, Istmenge)
VALUES (7011, 7001, 1, 1, 'MA', 'B-200', 'B-200', 2, 'Stk', 20, 20, 0)
GO
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft IN (250200461, 250200463)
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200461, 0, '*', '-1', 0)
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200463, 0, '*', 'PPS', 0)
GO
DELETE FROM abaMdeBelegarten WHERE Kennzeichen = 'PPS'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstPpsVerladungVK, IstKommissionierung, IstLagerbewegung, IstVKBeleg, IstEKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StuecklistenModusRL) VALUES ('PPS', 'Produktion Soll', -1, 0, 0, 0, 0, 0, -1, -1, 1, 1)
GO
