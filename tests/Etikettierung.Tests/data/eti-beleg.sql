-- Labels in document entry (ETI-04, with tests/Telrirel.Tests/data/telrirel-seed.sql): label report and printer of the
-- order confirmation VVB and of the user sa in document-entry mode (16) and delivery-note mode (17)
UPDATE ELBELORVKBelegarten SET USER_EtikettBericht = 'Artikeletikett', USER_EtikettDrucker = 'Zebra-01' WHERE Kennzeichen = 'VVB'
GO
INSERT INTO USysabaUser (Mandant, UserName, Bearbeitungsart, BerichtName, DruckerName) VALUES (1, 'sa', 16, 'Artikeletikett', 'Zebra-01'), (1, 'sa', 17, 'Lieferetikett', 'Zebra-02')
GO
UPDATE ELBELORArtikel SET Aktiv = -1 WHERE Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis) VALUES (1, 101, 1, 36, 36), (1, 102, 1, 10, 10)
GO
