-- Seed for the Extension jobs (064, 065): two articles, a warehouse at site S1 with a storage place in zone K1,
-- three periods of 2026, two users, period locking per user (property 250204305 = 2)
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('EXT-A1', 'EXT-A2');
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode) VALUES (1, 'EXT-A1', 'Schraube'), (1, 'EXT-A2', 'Mutter');
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer IN ('EXT-A1', 'EXT-A2');
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID) VALUES (1, 'EXT-A1', 0), (1, 'EXT-A2', 0);
DELETE FROM ELBELORLagerorte WHERE Mandant = 1 AND Lagerkennung = 'EXTL';
INSERT INTO ELBELORLagerorte (Mandant, Lagerkennung, Bezeichnung, USER_Standort, USER_Kommissionierzone) VALUES (1, 'EXTL', 'Hauptlager', 'S1', 'K1');
DELETE FROM ELBELORLagerplaetze WHERE Mandant = 1 AND PlatzID = 9001;
INSERT INTO ELBELORLagerplaetze (Mandant, PlatzID, Lagerkennung, Kurzbezeichnung, USER_Kommissionierzone) VALUES (1, 9001, 'EXTL', 'R01', 'K1');
DELETE FROM ELBELORMandantenPerioden WHERE Mandant = 1 AND Jahr = 2026 AND Periode IN (1, 2, 3);
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende, Gesperrt) VALUES
  (1, 2026001, 2026, 1, '2026-01-01', '2026-01-31', 0), (1, 2026002, 2026, 2, '2026-02-01', '2026-02-28', 0), (1, 2026003, 2026, 3, '2026-03-01', '2026-03-31', 0);
DELETE FROM USysSecurityUser WHERE UserName IN ('anna', 'bert');
INSERT INTO USysSecurityUser (UserName) VALUES ('anna'), ('bert');
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft = 250204305;
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Wert, PartnerId) VALUES (250204305, 0, 1, '2', '*');
-- picking zones: K1 and K2 active, K3 inactive
DELETE FROM abaMdeKommissionierzonen WHERE Mandant = 1;
INSERT INTO abaMdeKommissionierzonen (Mandant, Kommissionierzone, Matchcode, Aktiv) VALUES (1, 'K1', 'Kleinteile', -1), (1, 'K2', 'Palettenware', -1), (1, 'K3', 'Alt', 0);
