-- VPPS-09 (155 GesamtFM, total completion with retrograde booking), on top of tests/RueckmeldungEngine.Tests/data/vpps10.sql:
-- M-200 is booked retrogradely (article user field), the finished goods are received with the total completion (59012 = 2),
-- the open remainder is booked (59008 = 2), work places too (59005 = -1).
UPDATE ELBELORArtikel SET USER_RetrogradBuchen = -1 WHERE Mandant = 1 AND Artikelnummer = 'M-200';
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft IN (59005, 59008, 59012) AND Jahr = 0 AND PartnerId = '*';
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 59005, 0, '*', '-1'), (1, 59008, 0, '*', '2'), (1, 59012, 0, '*', '2');
