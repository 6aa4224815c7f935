-- RES-01 with 042's feedback lists (146, 99, 101), after vpps10.sql and res-fa-seed.sql: M-200 is batch-tracked; bin 10
-- (HL-10) holds 30 of its batch CH-1, of which 20 are reserved for material line 2001 of production order 1001.
UPDATE ELBELORArtikel SET Chargenpflicht = 1 WHERE Mandant = 1 AND Artikelnummer = 'M-200';
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (10, 1, 'HL', 'HL-10', 'Hauptlager 10', 0);
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 1010, 10, 'M-200', 0, '', 30);
INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (1, 1010, 'CH-1', 30);
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum) VALUES (1, 'M-200', 0, 'CH-1', '2027-06-30');
