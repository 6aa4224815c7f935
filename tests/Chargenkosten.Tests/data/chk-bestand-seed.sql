-- CHK-05 "only batches in stock" (KalkulationChargenNurBestand), on top of chk-seed.sql: 12 pieces of A-100 batch CH-1
-- in stock on bin 1; CH-2's stock row is used up (0).
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 9501, 1, 'A-100', 0, 12)
GO
INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (1, 9501, 'CH-1', 12), (1, 9501, 'CH-2', 0)
GO
