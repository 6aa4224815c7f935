-- Company data for the batch origin XML (133) and its COM face (148), the batch-XML jobs (051) and their tasks (004):
-- VRNZ-12 ... VRNZ-15, COM-04, TASK-01, TASK-02, RNZ-54.
-- The user fields the XML code reads, as the ERP registers them (USysClassFields; the columns are
-- in stubs/RenlarexHost/ErpSchema.sql).
-- Export and import folders of the XML files (company properties 250203837, 250203838).
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250203837, 0, '*', '/tmp/vrnzxml/export'), (1, 250203838, 0, '*', '/tmp/vrnzxml/import')
GO
-- K-100 (cooked ham) is exported, its raw material R-200 (pork leg) comes with the supplier's XML; H-300 is neither.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, USER_ChargeXMLImport, USER_ChargeXMLExport, USER_XMLProductClass, USER_XMLCorporateGroup, USER_XMLProductSort, USER_XMLPictureKey, USER_XMLMultiPictureKeys)
VALUES ('K-100', 1, 'Kochschinken', 'SCHINKEN', 0, -1, 'Fleischwaren', 'Muster-Gruppe', 'Schinken', 'PIC-K100', 'P1;P2'),
       ('R-200', 1, 'Schweinekeule', 'KEULE', -1, 0, NULL, NULL, NULL, NULL, NULL),
       ('H-300', 1, 'Gewuerz', 'GEWUERZ', 0, 0, NULL, NULL, NULL, NULL, NULL)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum) VALUES (1, 'K-100', 0, 'C1', '2027-01-31'), (1, 'R-200', 0, 'WE-1', '2027-01-15'), (1, 'R-200', 0, 'WE-2', '2027-01-20'), (1, 'H-300', 0, 'G-1', '2028-01-01')
GO
-- batch C1 of K-100 was made from WE-1 of R-200 and G-1 of H-300; WE-2 has no supplier XML yet
INSERT INTO dalnoViaWareneinsatz (MachineID, Mandant, WareneinsatzID, Artikelnummer, AuspraegungID, Charge, WEArtikelnummer, WEAuspraegungID, WECharge, Datum)
VALUES ('M1', 1, 1, 'K-100', 0, 'C1', 'R-200', 0, 'WE-1', '2026-12-10'), ('M1', 1, 2, 'K-100', 0, 'C1', 'H-300', 0, 'G-1', '2026-12-10'),
       ('M1', 1, 3, 'K-100', 0, 'C2', 'R-200', 0, 'WE-2', '2026-12-11')
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum) VALUES (1, 'K-100', 0, 'C2', '2027-02-28')
GO
-- supplier L70000 sends XML under supplier code S1 and knows R-200 as SK-77; customer D10000 gets the exports (code C9)
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, USER_SupplierCode) VALUES ('L70000', 'L', 1, 'Schlachthof Nord', 'S1'), ('D10000', 'D', 1, 'Feinkost Sued', 'C9')
GO
INSERT INTO ELBELORArtikelLieferant (Mandant, Lieferant, AuspraegungID, Artikelnummer, Bestellnummer) VALUES (1, 'L70000', 0, 'R-200', 'SK-77')
GO
INSERT INTO ELBELORArtikelKunden (Mandant, Kunde, Artikelnummer, AuspraegungID, Referenznummer, Bezeichnung1, USER_XMLContractNumber) VALUES (1, 'D10000', 'K-100', 0, 'KD-4711', 'Schinken gekocht', 'V-2026-01')
GO
-- TASK-01: the batches to export, as the task's TableView names them (columns of ChargenXmlKey and Mandant)
CREATE VIEW abavwChargeXMLExportTest AS SELECT 1 AS Mandant, 'D10000' AS Kto, NULL AS SupplierCode, 'K-100' AS Artikelnummer, 0 AS AuspraegungId, 'C1' AS Charge
GO
