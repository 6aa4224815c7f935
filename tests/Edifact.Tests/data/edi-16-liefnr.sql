-- EDI-16: a second customer account D10001 (delivery address 502) under the same GLN 4012345000009 as D10000; the
-- supplier numbers the customers know us by (user field USER_LieferantenNR of the account) tell them apart
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1, LieferOrt, LieferLand, USER_ILN, Aktiv) VALUES (502, 1, 'Kunde Nord Filiale', 'Kiel', 'D', '4012345000009', -1);
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, Aktiv) VALUES ('D10001', 'D', 1, 'KUNDE NORD KIEL', 502, -1);
UPDATE ELBELORAdressen SET Aktiv = -1 WHERE Mandant = 1 AND Adresse = 501;
UPDATE ELBELORKontokorrent SET USER_LieferantenNR = 'L-0815' WHERE Mandant = 1 AND Kto = 'D10000';
UPDATE ELBELORKontokorrent SET USER_LieferantenNR = 'L-4711' WHERE Mandant = 1 AND Kto = 'D10001';
