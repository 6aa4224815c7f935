-- 034 (CORE-37 … CORE-41), on top of tests/RueckmeldungEngine.Tests/data/vpps10.sql: the bill of resources of P-100
-- (variant 1, released) with material M-200 and operation MONT.
DELETE FROM ELBELORPpsRessourcenKopf WHERE Mandant = 1 AND Artikelnummer = 'P-100';
INSERT INTO ELBELORPpsRessourcenKopf (Mandant, Artikelnummer, Variante, AuspraegungID, [Status], Bezeichnung1, Bezeichnung2, Matchcode, DimText, Zeichnungsnummer, Memo, LosVon, LosBis)
VALUES (1, 'P-100', '1', 0, 'G', 'Produkt', '', 'PRODUKT', '', 'Z-100', '', 1, 1000);
DELETE FROM ELBELORPpsRessourcenPositionen WHERE Mandant = 1 AND Artikelnummer = 'P-100';
INSERT INTO ELBELORPpsRessourcenPositionen (Mandant, Artikelnummer, Variante, AuspraegungIDKopf, Position, RessourceTyp, RessourceNummer, AuspraegungID, Menge)
VALUES (1, 'P-100', '1', 0, 1, 'MA', 'M-200', 0, 2), (1, 'P-100', '1', 0, 2, 'AG', 'MONT', 0, 1);
-- company settings of the total completion: material, work place and external feedback booked automatically (-1)
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft IN (59005, 59011) AND Jahr = 0 AND PartnerId = '*';
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 59005, 0, '*', '-1'), (1, 59011, 0, '*', '-1');
