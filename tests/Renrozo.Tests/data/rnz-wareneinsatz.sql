-- RNZ-06 (batch where-used trees). Load after rnz-seed.sql (order 5001: M-10 M1/M2 into K-100 C1/C2).
-- By hand: K-100 batch C1 went into W-200 batch W1 (8 pieces) and W1 into P-300 batch P1; W1 is locked (status 2).
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus) VALUES (1, 'W-200', 0, 'W1', '2027-01-10', 2)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus) VALUES (1, 'P-300', 0, 'P1', '2027-02-01', 0)
GO
INSERT INTO dalnoViaWareneinsatz (MachineID, Mandant, WareneinsatzID, Artikelnummer, AuspraegungID, Charge, WEArtikelnummer, WEAuspraegungID, WECharge, Bemerkungen, Datum, StatusBearbeiter)
VALUES ('M1', 1, 1, 'W-200', 0, 'W1', 'K-100', 0, 'C1', '8 Stück', '2026-12-18 08:00:00', 'sa')
GO
INSERT INTO dalnoViaWareneinsatz (MachineID, Mandant, WareneinsatzID, Artikelnummer, AuspraegungID, Charge, WEArtikelnummer, WEAuspraegungID, WECharge, Bemerkungen, Datum, StatusBearbeiter)
VALUES ('M1', 1, 2, 'P-300', 0, 'P1', 'W-200', 0, 'W1', NULL, '2026-12-18 09:00:00', 'sa')
GO
