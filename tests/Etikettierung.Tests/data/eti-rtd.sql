-- Labels of 063's screens (ETI-09 … ETI-13, on top of eti-seed.sql): the delivery note VLS prints
-- article and postal labels (document type user fields), customer D-100 wants postal labels, D-200 not; in sales the label
-- count may be changed (250200307) and is printed without asking (250200310); E-100 is batch-required (2), E-200
-- serial-required (2).
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, USER_MitEtikettierung, USER_MitPostetikett) VALUES ('VLS', 'Lieferschein', -1, -1)
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, IstGesperrt, Aktiv, USER_MitPostetikett) VALUES
 ('D-100', 'D', 1, 'Kunde Post', 0, -1, -1), ('D-200', 'D', 1, 'Kunde ohne Post', 0, -1, 0)
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200307, 0, '*', '-1', 0), (1, 250200310, 0, '*', '-1', 0)
GO
UPDATE ELBELORArtikel SET Chargenpflicht = 2, Nachweispflicht = 0 WHERE Mandant = 1 AND Artikelnummer = 'E-100'
GO
UPDATE ELBELORArtikel SET Chargenpflicht = 0, Nachweispflicht = 2 WHERE Mandant = 1 AND Artikelnummer = 'E-200'
GO
-- ETI-11: the user's goods-receipt label (mode 1) for stock labels
INSERT INTO USysabaUser (Mandant, UserName, Bearbeitungsart, BerichtName, DruckerName) VALUES (1, 'sa', 1, 'Wareneingangsetikett', 'Zebra-04')
GO
