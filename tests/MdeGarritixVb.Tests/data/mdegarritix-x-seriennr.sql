-- Count list 7005: serial number SN-7001 of article S-700 (serial-number obligation) counted on bin 7102 (Gezaehlt 1), still listed uncounted on bin
-- 7101 (Gezaehlt 0), where the stock holds it (stock row 7001).
DELETE FROM ELBELORLagerplaetze WHERE Mandant = 1 AND PlatzID IN (7101, 7102)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, Dimensionsebene, IstGesperrt) VALUES (7101, 1, 'SN', 'SN-01', 'Regal 1', 1, 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, Dimensionsebene, IstGesperrt) VALUES (7102, 1, 'SN', 'SN-02', 'Regal 2', 1, 0)
GO
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer = 'S-700'
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, Lagerfuehrung, DezimalstellenBasis, Nachweispflicht) VALUES ('S-700', 1, 'Bohrmaschine', 'S-700', 'Stk', 'Stk', 'Stk', -1, 0, 2)
GO
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer = 'S-700'
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('S-700', 1, 0)
GO
DELETE FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND BestandsID = 7001
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 7001, 7101, 'S-700', 0, '', 1)
GO
DELETE FROM ELBELORLagerplatzbestaendeSerienNr WHERE Mandant = 1 AND BestandsID = 7001
GO
INSERT INTO ELBELORLagerplatzbestaendeSerienNr (Mandant, BestandsID, Seriennummer) VALUES (1, 7001, 'SN-7001')
GO
DELETE FROM KHKIVBelegePositionen WHERE Mandant = 1 AND ZaehllisteID = 7005
GO
INSERT INTO KHKIVBelegePositionen (Mandant, ZaehllisteID, Position, PlatzId, Artikelnummer, AuspraegungID, Istbestand) VALUES (1, 7005, 1, 7101, 'S-700', 0, 0)
GO
INSERT INTO KHKIVBelegePositionen (Mandant, ZaehllisteID, Position, PlatzId, Artikelnummer, AuspraegungID, Istbestand) VALUES (1, 7005, 2, 7102, 'S-700', 0, 1)
GO
DELETE FROM KHKIVBelegePositionenSerienNr WHERE Mandant = 1 AND ZaehllisteID = 7005
GO
INSERT INTO KHKIVBelegePositionenSerienNr (Mandant, ZaehllisteID, Position, Seriennummer, BestandsID, IVBestandsID, Gezaehlt, Lagerbestand) VALUES (1, 7005, 1, 'SN-7001', 7001, 0, 0, 1)
GO
INSERT INTO KHKIVBelegePositionenSerienNr (Mandant, ZaehllisteID, Position, Seriennummer, BestandsID, IVBestandsID, Gezaehlt, Lagerbestand) VALUES (1, 7005, 2, 'SN-7001', 0, 0, 1, 0)
GO
-- the stock movement of the correction: EV (withdrawal)
DELETE FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'EV'
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'EV', 'Entnahme', -1)
GO
