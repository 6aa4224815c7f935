-- RNZ-31 label scans booked per workstation (property 250203929 = 4): the row of abaPalettenArbeitsplaetze (production
-- variant without Bauknecht PPS) decides; workstation 07 books at once (USER_PalettenScannen 3), 08 does not (0).
UPDATE ELBELORMandanten SET Wert = 'PPS' WHERE Mandant = 1 AND Eigenschaft = 250203919
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203929, 0, 1, 'Paletten sofort scannen', '4', '*')
GO
INSERT INTO abaPalettenArbeitsplaetze (Mandant, Arbeitsplatznummer, USER_PalettenScannen) VALUES (1, '07', 3), (1, '08', 0)
GO
