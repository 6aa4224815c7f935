-- RNZ-36 stock booking: bins 1 and 2 of store HL, K-100 stock-managed with 40 pieces on bin 1, the pallets' correction
-- transfer movement type IU (stock row 1 taken: the counter of stock rows starts after it).
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (1, 1, 'HL', 1, 1, 1, 3, 'HL;1;1;1', 'Regal 1 Fach 1', 0, 0), (2, 1, 'HL', 1, 1, 2, 3, 'HL;1;1;2', 'Regal 1 Fach 2', 0, 0)
GO
UPDATE ELBELORArtikel SET Lagerfuehrung = -1 WHERE Mandant = 1 AND Artikelnummer = 'K-100'
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'IU', 'Umbuchung Palette', 0)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 1, 1, 'K-100', 0, 40)
GO
INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (1, 1, 'C1', 40)
GO
INSERT INTO USysTan (Name, Mandant, Wert) VALUES ('ELBELORLagerplatzbestaende', 1, 1)
GO
