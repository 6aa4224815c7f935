-- Seed for the runs of 031 (DMS archive) and 032 (stock, bookings, inventory) through the host runner (company 1).
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (80, 0, 1, 'DMS Archivkonfiguration', '1', '*')
GO
INSERT INTO USysDMSArchiveConfiguration (ArchiveConfigurationID, Bezeichnung, DmsID, DocumentInboxDirectory, ArchiveDirectory, UserName, Password)
VALUES (1, 'Belegarchiv', 'DMS-1', '/tmp/lrun/inbox', '/tmp/lrun/dms', 'dmsuser', 'geheim')
GO
INSERT INTO USysDMSDocumentTypeMapping (ArchiveConfigurationID, ErpDocumentType, MappedDocumentType, UseIndexRecordSource) VALUES (1, 'EXTENDEDPRINTING.VRE.3', 'Rechnung (erweitert)', NULL)
GO
INSERT INTO USysDMSDocumentTypeMapping (ArchiveConfigurationID, ErpDocumentType, MappedDocumentType, UseIndexRecordSource) VALUES (1, 'VLI5', 'Lieferschein', 1)
GO
INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung, IstSperrlager, IstWELager, IstHauptWELager, Aktiv) VALUES ('HL', 1, 'Hauptlager', 0, -1, -1, -1)
GO
INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung, IstSperrlager, IstWELager, IstHauptWELager, Aktiv) VALUES ('SP', 1, 'Sperrlager', -1, 0, 0, -1)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (10, 1, 'HL', 0, 0, 0, 0, 'HL;0;0;0', 'Hauptlager', 0, 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (11, 1, 'HL', 1, 1, 1, 3, 'HL;1;1;1', 'Regal 1 Fach 1', 0, 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (12, 1, 'HL', 1, 1, 2, 3, 'HL;1;1;2', 'Regal 1 Fach 2', 0, 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (20, 1, 'SP', 0, 0, 0, 0, 'SP;0;0;0', 'Sperrlager', 0, 0)
GO
INSERT INTO ELBELORAdressenVerweise (Mandant, Adresse, Kategorie, Verweis) VALUES (1, 70001, 43, 'SP')
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Matchcode, Artikelgruppe, Hauptartikelgruppe, Vaterartikelgruppe, Basismengeneinheit, Lagermengeneinheit, UmrechnungsFaktorLME, DezimalstellenLager, DezimalstellenBasis, Verkaufsmengeneinheit, UmrechnungsfaktorVK, DezimalstellenVK, Lagerfuehrung, Chargenpflicht, Nachweispflicht)
VALUES ('A-100', 1, 'Schraube M6', 'SCHR', 'EISEN', 'EISEN', 'Stk', 'Stk', 1, 2, 2, 'Stk', 1, 2, -1, 0, 0)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Matchcode, Artikelgruppe, Hauptartikelgruppe, Vaterartikelgruppe, Basismengeneinheit, Lagermengeneinheit, UmrechnungsFaktorLME, DezimalstellenLager, DezimalstellenBasis, Verkaufsmengeneinheit, UmrechnungsfaktorVK, DezimalstellenVK, Lagerfuehrung, Chargenpflicht, Nachweispflicht)
VALUES ('B-200', 1, 'Farbe blau', 'FARB', 'CHEM', 'CHEM', 'kg', 'kg', 1, 3, 3, 'kg', 1, 3, -1, 3, 0)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Matchcode, Artikelgruppe, Hauptartikelgruppe, Vaterartikelgruppe, Basismengeneinheit, Lagermengeneinheit, UmrechnungsFaktorLME, DezimalstellenLager, DezimalstellenBasis, Verkaufsmengeneinheit, UmrechnungsfaktorVK, DezimalstellenVK, Lagerfuehrung, Chargenpflicht, Nachweispflicht)
VALUES ('S-300', 1, 'Pumpe P3', 'PUMP', 'MASCH', 'MASCH', 'Stk', 'Stk', 1, 0, 0, 'Stk', 1, 0, -1, 0, 3)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, LetzterEK, MittlererEK, KalkulatorischerEK) VALUES ('A-100', 1, 0, 0.12, 0.10, 0.11)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, LetzterEK, MittlererEK, KalkulatorischerEK) VALUES ('B-200', 1, 0, 4.00, 3.50, NULL)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, LetzterEK, MittlererEK, KalkulatorischerEK) VALUES ('S-300', 1, 0, 250.00, 240.00, 245.00)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum) VALUES (1, 'B-200', 0, 'CH-1', '2027-03-31')
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum) VALUES (1, 'B-200', 0, 'CH-2', '2027-06-30')
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 1, 11, 'A-100', 0, 20)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 2, 11, 'B-200', 0, 15)
GO
INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (1, 2, 'CH-1', 10)
GO
INSERT INTO ELBELORLagerplatzbestaendeChargen (Mandant, BestandsID, Charge, Menge) VALUES (1, 2, 'CH-2', 5)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 3, 12, 'S-300', 0, 2)
GO
INSERT INTO ELBELORLagerplatzbestaendeSerienNr (Mandant, BestandsID, Seriennummer) VALUES (1, 3, 'SN-1')
GO
INSERT INTO ELBELORLagerplatzbestaendeSerienNr (Mandant, BestandsID, Seriennummer) VALUES (1, 3, 'SN-2')
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'LU', 'Umbuchung', 0)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'LZ', 'Zugang', 1)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'LA', 'Abgang', -1)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'IV', 'Inventurumbuchung', 0)
GO
INSERT INTO KHKIVBelege (Zaehlliste, Jahr, Mandant, Zaehldatum, IstVerbucht, ZaehllisteID, Inventurmethode, USER_MDEInventurmethode) VALUES ('Z-2026-1', 2026, 1, '2026-12-18', 0, 1, 1, 1)
GO
INSERT INTO KHKIVBelegePositionen (Mandant, ZaehllisteID, Position, PlatzId, Artikelnummer, AuspraegungID, Lagerkennung, Dimension1, Dimension2, Dimension3, Buchbestand, Istbestand, Chargenpflichtig, Seriennrpflichtig, EditFlag, Sperrstatus)
VALUES (1, 1, 1, 11, 'A-100', 0, 'HL', 1, 1, 1, 20, NULL, 0, 0, 0, 1)
GO
INSERT INTO USysTan (Name, Mandant, Wert) VALUES ('ELBELORLagerplaetze', 1, 100)
GO
INSERT INTO USysTan (Name, Mandant, Wert) VALUES ('ELBELORLagerplatzbestaende', 1, 100)
GO
