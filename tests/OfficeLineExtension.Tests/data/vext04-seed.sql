-- VEXT-04 (on top of vext-seed.sql), the refill of picking places: a picking warehouse KOM (site S1, zone Z1) with
-- places 61/62; A-100 has 7 on place 61 (minimum 20, maximum 100, packs of 12) and 10 on HL-01; B-200 has 30 on place 62
-- (minimum 5, maximum 50)
INSERT INTO ELBELORLagerorte (Mandant, Lagerkennung, Bezeichnung, USER_Standort, USER_Kommissionierzone) VALUES (1, 'KOM', 'Kommissionierlager', 'S1', 'Z1')
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (61, 1, 'KOM', 'KOM-61', 'Pick 61', 0), (62, 1, 'KOM', 'KOM-62', 'Pick 62', 0)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 61, 61, 'A-100', 0, 7), (1, 62, 62, 'B-200', 0, 30)
GO
INSERT INTO abaLagerplatzBestandsgrenzen (Mandant, PlatzID, Artikelnummer, AuspraegungID, Aktiv, Mindestbestand, MaximalMenge, Gebindefaktor, KommAusVorratAbMenge)
VALUES (1, 61, 'A-100', 0, -1, 20, 100, 12, 0), (1, 62, 'B-200', 0, -1, 5, 50, 0, 0)
GO
