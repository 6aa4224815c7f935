-- EDIFACT jobs (013): a sales invoice with one position and the record layout AR100 (version 1) of the outgoing
-- AR records: record type, document number, date, recipient, a constant and the first position's article.
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID = 4711;
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, A1Name1, Belegnummer, Belegdatum, A0Empfaenger, WKz)
 VALUES (1, 4711, 'VFR', 'Kunde Nord GmbH', 300123, '2026-12-15', 'D10000', 'EUR');
DELETE FROM ELBELORVKBelegePositionen WHERE Mandant = 1 AND BelID = 4711;
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID) VALUES (1, 4711, 1, 0);
DELETE FROM EDI2ARSA WHERE sa = 'AR100';
INSERT INTO EDI2ARSA (sa, Version, FeldID, Feldname, Von, Laenge, ELBELORTabelle, khkfeldname, Konvertierung, Konstante, Typ) VALUES
 ('AR100', 1, 1, 'Satzart', 1, 5, NULL, NULL, 999, 'AR100', 'AN'),
 ('AR100', 1, 2, 'Belegnummer', 6, 10, 'KHKVKBelege', 'Belegnummer', 0, NULL, 'N'),
 ('AR100', 1, 3, 'Belegdatum', 16, 8, 'KHKVKBelege', 'Belegdatum', 0, NULL, 'N'),
 ('AR100', 1, 4, 'Waehrung', 24, 3, 'KHKVKBelege', 'WKz', 0, NULL, 'AN'),
 ('AR100', 1, 5, 'Testkennzeichen', 27, 1, NULL, NULL, 990, NULL, 'N'),
 ('AR100', 1, 6, 'Frei', 28, 12, NULL, NULL, 0, NULL, 'SPACE');
-- partner: customer account D10000 with its address and GLN
DELETE FROM ELBELORAdressen WHERE Mandant = 1 AND Adresse = 501;
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1, Name2, LieferStrasse, LieferPLZ, LieferOrt, LieferLand, Telefon, USER_ILN)
 VALUES (501, 1, 'Kunde Nord GmbH', 'Einkauf', 'Hafenweg 3', '20457', 'Hamburg', 'D', '040 123456', '4012345000009');
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'D10000';
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, Aktiv) VALUES ('D10000', 'D', 1, 'KUNDE NORD', 501, -1);
-- the same layout for the other outgoing types (each checked against its licence) and PR
DELETE FROM EDI2RGSA WHERE sa = 'RG100';
INSERT INTO EDI2RGSA SELECT 'RG100', Version, FeldID, Feldname, Von, Laenge, ELBELORTabelle, khkfeldname, Konvertierung, REPLACE(Konstante, 'AR', 'RG'), Uebersetzung, Typ FROM EDI2ARSA WHERE sa = 'AR100';
DELETE FROM EDI2PRSA WHERE sa = 'PR100';
INSERT INTO EDI2PRSA SELECT 'PR100', Version, FeldID, Feldname, Von, Laenge, ELBELORTabelle, khkfeldname, Konvertierung, REPLACE(Konstante, 'AR', 'PR'), Uebersetzung, Typ FROM EDI2ARSA WHERE sa = 'AR100';
-- incoming payment advice (ZA200): document number, amount, date into the value fields
DELETE FROM EDI2ZASA WHERE sa = 'ZA200';
INSERT INTO EDI2ZASA (sa, Version, FeldID, Feldname, Von, Laenge, ELBELORTabelle, khkfeldname, Typ) VALUES
 ('ZA200', 1, 1, 'DOKNR', 6, 10, 'abaWert', 'Wert1String', 'AN'),
 ('ZA200', 1, 2, 'BETRAG', 16, 12, 'abaWert', 'Wert1Decimal', 'N'),
 ('ZA200', 1, 3, 'DATUM', 28, 8, 'abaWert', 'Wert2String', 'N');
UPDATE ELBELORAdressen SET Aktiv = -1 WHERE Mandant = 1 AND Adresse = 501;
-- EDI-20: the invoice 4711 (VFR, counts positively as invoiced) transformed into the credit note 4712 (VGU, negatively)
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen IN ('VFR', 'VGU');
INSERT INTO ELBELORVKBelegarten (Kennzeichen, GGBerechnet, GGBerechnetWirkung) VALUES ('VFR', -1, 1), ('VGU', -1, -1);
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID = 4712;
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, A1Name1, Belegnummer, Belegdatum, A0Empfaenger, WKz)
 VALUES (1, 4712, 'VGU', 'Kunde Nord GmbH', 500011, '2026-12-17', 'D10000', 'EUR');
-- EDI-16: the customer D10000 as invoice partner (RG)
DELETE FROM EDI2Partner WHERE Mandant = 1 AND Partner = 'D10000';
INSERT INTO EDI2Partner (Mandant, Partner, Protokollart, ILN, KundenNr1, KundenNr2, Anschrift) VALUES (1, 'D10000', 'RG', '4012345000009', 'LIEF-77', 'K-9', 'Kunde Nord GmbH, Hamburg');
-- EDI-16: the company's own address (address 500, linked as category 1 'Mandant') and D10000's matchcode/language
DELETE FROM ELBELORAdressen WHERE Mandant = 1 AND Adresse = 500;
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1, LieferStrasse, LieferPLZ, LieferOrt, LieferLand, Telefon, Matchcode)
 VALUES (500, 1, 'Muehle Sued AG', 'Kornweg 1', '80331', 'Muenchen', 'D', '089 4711', 'MUEHLE SUED');
DELETE FROM ELBELORAdressenVerweise WHERE Mandant = 1 AND Kategorie = 1;
INSERT INTO ELBELORAdressenVerweise (Mandant, Adresse, Kategorie, Verweis) VALUES (1, 500, 1, 'Mandant');
UPDATE ELBELORAdressen SET Matchcode = 'KUNDE NORD', Sprache = 'D' WHERE Mandant = 1 AND Adresse = 501;
