-- Labels of production (ETI-06/07, with tests/RueckmeldungEngine.Tests/data/vpps10.sql): print on completion feedback
-- (250200328), label report of sa for completion reports (mode 13), production orders (7) and their positions (8)
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200328, 0, '*', '-1', 0)
GO
INSERT INTO USysabaUser (Mandant, UserName, Bearbeitungsart, BerichtName, DruckerName) VALUES (1, 'sa', 13, 'FA-Fertigetikett', 'Zebra-04'), (1, 'sa', 7, 'FA-Etikett', 'Zebra-04'), (1, 'sa', 8, 'FA-Positionsetikett', 'Zebra-04'), (1, 'sa', 18, 'FA-Werkstattetikett', 'Zebra-04')
GO
INSERT INTO ELBELORVariantenAnzeigeTexte (Mandant, AuspraegungID, AuspraegungText) VALUES (1, 0, '')
GO
