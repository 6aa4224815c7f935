-- Seed data for the label jobs (060/061/028): fiscal period, an article with variant EAN, the label report/printer of the
-- user sa for menu labels (mode 3), a print job with two unprinted labels (ETI-23) and one printed label.
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende) VALUES
 (1, 2026012, 2026, 12, '2026-12-01', '2026-12-31 23:59:59')
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Bezeichnung2, Basismengeneinheit, Lagermengeneinheit, Artikelgruppe, Hersteller) VALUES
 (1, 'E-100', 'ETIKETTENROLLE', 'Etikettenrolle 100x50', 'weiss', 'Stk', 'Stk', '1000', 'Rollwerk')
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID, EANNummer) VALUES (1, 'E-100', 0, '4012345678901')
GO
INSERT INTO USysabaUser (Mandant, UserName, Bearbeitungsart, BerichtName, DruckerName) VALUES (1, 'sa', 3, 'Artikeletikett', 'Zebra-01')
GO
INSERT INTO abaDruckJob (Mandant, Benutzer, Datum) VALUES (1, 'sa', '2026-12-18')
GO
INSERT INTO abaDruckEtiketten (Mandant, ID, ConnID, DruckJobId, Artikelnummer, Bezeichnung1, AnzahlEtiketten, BerichtName, DruckerName, IstGedruckt) VALUES
 (1, 1, 7, 1, 'E-100', 'Etikettenrolle 100x50', 2, 'Artikeletikett', 'Zebra-01', 0),
 (1, 2, 7, 1, 'E-100', 'Etikettenrolle 100x50', 1, 'Artikeletikett', 'Zebra-01', 0),
 (1, 3, 7, 1, 'E-100', 'Etikettenrolle 100x50', 1, 'Altbericht', 'Zebra-01', -1)
GO
