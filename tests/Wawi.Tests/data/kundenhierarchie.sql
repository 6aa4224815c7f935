-- Seed for the customer-hierarchy statistics (187, 073): one article in group G1, two invoices of customer D100
-- (Kontor K1, Zentrale Z1) in December 2026 and their sales-statistics rows
DELETE FROM ELBELORArtikelgruppen WHERE Mandant = 1 AND Artikelgruppe = 'G1';
INSERT INTO ELBELORArtikelgruppen (Mandant, Hauptartikelgruppe, VaterArtikelgruppe, Artikelgruppe, Bezeichnung, TempSelectKey) VALUES (1, 'G1', 'G1', 'G1', 'Schrauben', '001');
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer = 'KH-A1';
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Hauptartikelgruppe, Vaterartikelgruppe, Artikelgruppe) VALUES (1, 'KH-A1', 'Schraube M6', 'G1', 'G1', 'G1');
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID IN (7101, 7102);
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegdatum, A0Empfaenger, USER_Kunde, USER_Kontor, USER_Zentrale, USER_intZentrale) VALUES
  (1, 7101, 'VFR', '2026-12-02', 'D100', 'D100', 'K1', 'Z1', ''), (1, 7102, 'VFR', '2026-12-09', 'D100', 'D100', 'K1', 'Z1', '');
DELETE FROM ELBELORVKBelegePositionen WHERE Mandant = 1 AND BelPosID IN (7201, 7202);
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Artikelnummer, Artikelgruppe, Menge, MengeVKUmrechnung, MengeVKEinheit, MengeVKNKS, MengeBasiseinheit, MengeBasisNKS) VALUES
  (1, 7101, 7201, 'KH-A1', 'G1', 10, 1, 'Stk', 0, 'Stk', 0), (1, 7102, 7202, 'KH-A1', 'G1', 5, 1, 'Stk', 0, 'Stk', 0);
DELETE FROM ELBELORStatVK WHERE Mandant = 1 AND BelPosId IN (7201, 7202);
INSERT INTO ELBELORStatVK (Mandant, BelPosId, Kunde, Kundengruppe, Artikel, Menge, Umsatz) VALUES (1, 7201, 'D100', 'KG1', 'KH-A1', 10, 25.00), (1, 7202, 'D100', 'KG1', 'KH-A1', 5, 12.50);
-- the address of customer D100 in the hierarchy Z9 / K9 (the documents carry Z1 / K1 until copied)
DELETE FROM ELBELORAdressen WHERE Mandant = 1 AND Adresse = 7001;
INSERT INTO ELBELORAdressen (Mandant, Adresse, Name1, USER_Kunde, USER_Kontor, USER_Zentrale, USER_intZentrale) VALUES (1, 7001, 'Dachdecker Meier', 'D100', 'K9', 'Z9', 'I9');
UPDATE ELBELORVKBelege SET A0AdressNr = 7001 WHERE Mandant = 1 AND BelID IN (7101, 7102);
-- the account of customer D100 (group KG1) on address 7001
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'D100';
INSERT INTO ELBELORKontokorrent (Mandant, Kto, Adresse, Gruppe) VALUES (1, 'D100', 7001, 'KG1');
