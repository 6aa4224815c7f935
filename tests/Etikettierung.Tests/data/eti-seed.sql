-- Seed data for the label jobs (060/061/028): fiscal period, an article with variant EAN, the label report/printer of the
-- user sa for menu labels (mode 3), a print job with two unprinted labels (ETI-23) and one printed label.
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende) VALUES
 (1, 2026012, 2026, 12, '2026-12-01', '2026-12-31 23:59:59')
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Bezeichnung2, Basismengeneinheit, Lagermengeneinheit, Artikelgruppe, Hersteller, Aktiv) VALUES
 (1, 'E-100', 'ETIKETTENROLLE', 'Etikettenrolle 100x50', 'weiss', 'Stk', 'Stk', '1000', 'Rollwerk', -1)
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
-- company properties of the labels: EAN country code + company number (250200301/302), default customer (250200303)
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200301, 0, '*', '40', 0), (1, 250200302, 0, '*', '12345', 0)
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Basismengeneinheit, Lagermengeneinheit, Aktiv) VALUES (1, 'E-200', 'FOLIE', 'Folie 20my', 'm', 'm', -1)
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID) VALUES (1, 'E-200', 0)
GO
-- stock postings (ETI-05): movement type ZU prints labels, ZX does not; label report of sa in stock-posting mode (15)
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung, USER_MitEtikettierung) VALUES (1, 'ZU', 'Zugang mit Etikett', 1, -1), (1, 'ZX', 'Zugang', 1, 0)
GO
INSERT INTO USysabaUser (Mandant, UserName, Bearbeitungsart, BerichtName, DruckerName) VALUES (1, 'sa', 15, 'Lageretikett', 'Zebra-03')
GO
-- the display text row of "no variant" (AuspraegungID 0) that the stock and production labels read
INSERT INTO ELBELORVariantenAnzeigeTexte (Mandant, AuspraegungID, AuspraegungText) VALUES (1, 0, '')
GO
-- fixed assets (ETI-14): A-1 and A-2 in the asset group BGA, A-3 in a group that does not exist
INSERT INTO ELBELORGruppen (Typ, Gruppe, Mandant, Bezeichnung) VALUES (40, 'BGA', 1, 'Betriebsausstattung')
GO
INSERT INTO ELBELORAnlagen (Mandant, Anlage, Anlagegruppe) VALUES (1, 'A-1', 'BGA'), (1, 'A-2', 'BGA'), (1, 'A-3', 'XXX')
GO
