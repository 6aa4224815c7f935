-- stock labels (063, ETI-11): 30 pieces of E-100 on place L1-01 of warehouse L1
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, IstGesperrt) VALUES (1, 1, 'L1', 'L1-01', 0)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 1, 1, 'E-100', 0, 30)
GO
