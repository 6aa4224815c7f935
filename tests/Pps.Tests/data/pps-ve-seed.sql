-- PPS-08 (084/085), on top of tests/RueckmeldungEngine.Tests/data/vpps10.sql and pps-seed.sql: P-100 is a pallet article
-- (shipping units), the check of the total completion blocks (company property 250207803 = 2)
UPDATE ELBELORArtikel SET USER_IstPalettenArtikel = -1 WHERE Mandant = 1 AND Artikelnummer = 'P-100';
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft = 250207803;
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250207803, 0, '*', '2');
-- 10 pieces of production order 1001 reported (the total completion reports the actual quantity)
UPDATE ELBELORPpsFaBelege SET Istmenge = 10 WHERE Mandant = 1 AND BelID = 1001;
