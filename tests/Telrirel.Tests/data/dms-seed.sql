-- DMS archiving of a printed document (CORE-29), on top of telrirel-seed.sql and tests/Print.Tests/data/print-seed.sql (document
-- 4711 VRE, print process 5 with form TAN 51): the company's archive configuration (property 80; archive folder: the
-- stand-in's default beside the database), its DMS login, and the DMS type of the process's invoice form.
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft = 80
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (80, 0, 1, 'DMS Archivkonfiguration', '1', '*')
GO
DELETE FROM USysDMSArchiveConfiguration WHERE ArchiveConfigurationID = 1
GO
INSERT INTO USysDMSArchiveConfiguration (ArchiveConfigurationID, Bezeichnung, DmsID, DocumentInboxDirectory, ArchiveDirectory, UserName, Password)
VALUES (1, 'Belegarchiv', 'DMS-1', NULL, NULL, 'dmsuser', 'geheim')
GO
DELETE FROM USysDMSDocumentTypeMapping WHERE ArchiveConfigurationID = 1
GO
INSERT INTO USysDMSDocumentTypeMapping (ArchiveConfigurationID, ErpDocumentType, MappedDocumentType, UseIndexRecordSource) VALUES (1, 'EXTENDEDPRINTING.VRE.51', 'Rechnung', NULL)
GO
