-- VMDE-07: article count list 9 (A-100 on place 11, M-200 on place 1) to be opened with a value limit; both articles are
-- valued at 80 % of their average purchase price (valuation rate BS-80)
UPDATE ELBELORArtikel SET Bewertungssatz = 'BS-80' WHERE Mandant = 1 AND Artikelnummer IN ('A-100', 'M-200')
GO
INSERT INTO ELBELORBewertungssaetze (Mandant, Kennung, Prozentsatz) VALUES (1, 'BS-80', 80)
GO
INSERT INTO KHKIVBelege (Mandant, Jahr, ZaehllisteID, Zaehlliste, Zaehldatum, IstVerbucht) VALUES (1, 2026, 9, 'Inventur Wertgrenze', '2026-12-19', 0)
GO
INSERT INTO KHKIVBelegePositionen (Mandant, ZaehllisteID, Position, PlatzId, Artikelnummer, AuspraegungID, Buchbestand, Chargenpflichtig, Seriennrpflichtig, EditFlag, Sperrstatus)
VALUES (1, 9, 1, 11, 'A-100', 0, 20, 0, 0, 0, 1), (1, 9, 2, 1, 'M-200', 0, 100, 0, 0, 0, 1)
GO
