-- Test data of the MdeNext server jobs (Mandant 1): one article with a variant, two bins, a target document
-- with two positions, a document type, a user, an employee, colours, a workstation, a load carrier, a sync definition.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, Chargenpflicht, Nachweispflicht, Aktiv, Artikelgruppe)
VALUES ('A-100', 1, 'Schraube M6', 'SCHRAUBE M6', 'Stk', 'Stk', 'Stk', 0, 0, 0, -1, 'KLEIN')
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('A-100', 1, 0, '4000000000017')
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (10, 1, 'HL', 'HL-01', 'Hauptlager 01', 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung, IstGesperrt) VALUES (11, 1, 'HL', 'HL-02', 'Hauptlager 02', 0)
GO
INSERT INTO ELBELORMitarbeiter (Mandant, Nummer, UserName, Name, Matchcode, Aktiv, Kartennummer) VALUES (1, '4711', 'mde1', 'Maria Muster', 'MUSTER', -1, 'K-4711')
GO
INSERT INTO abaMdeUser (UserName, Description, Mitarbeiternummer, Aktiv, Standort) VALUES ('mde1', 'Lager 1', '4711', -1, NULL)
GO
INSERT INTO abaMdeFarben (ID, FarbeId, Bezeichnung, FarbeIdHex) VALUES (1, 255, 'Rot', '#FF0000')
GO
INSERT INTO abaMdeArbeitsplaetze (Mandant, Arbeitsplatz, Matchcode, Aktiv) VALUES (1, 'AP1', 'Wareneingang', -1)
GO
INSERT INTO abaLadungstraeger (Mandant, Ladungstraeger, Bezeichnung, Matchcode, Aktiv, Typ) VALUES (1, 'EUR', 'Europalette', 'EUR', -1, 0)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstSollBeleg, Aktiv) VALUES ('WE', 'Wareneingang', -1, -1)
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Empfaenger, Belegdatum, Referenznummer, ReferenzBelID, IstSollBeleg, IstVerarbeitet, IstBearbeitet, Liefertermin, Matchcode, FarbeIdHex)
VALUES ('SERVER', 1, 1, 1001, 'WE', 'Wareneingang', '70001', '2026-12-01', 'B-1001', 501, -1, 0, 0, '2026-12-20', 'Lieferant A', '#FF0000')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeBasis, MengeVerarbeitet, Mengeneinheit, LagerPlatzID, PosType)
VALUES (1, 'SERVER', 1, 1001, 1, 1, 'A-100', 0, 'Schraube M6', 10, 10, 0, 'Stk', 10, 0)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeBasis, MengeVerarbeitet, Mengeneinheit, LagerPlatzID, PosType)
VALUES (1, 'SERVER', 1, 1001, 2, 2, 'A-100', 0, 'Schraube M6', 5, 5, 0, 'Stk', 11, 0)
GO
INSERT INTO abaSyncDefinition (AppName, AppVersion) VALUES ('belnetor.mde.next', '1.0')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (1, 'abaMdeFarben')
GO
INSERT INTO abaWaage (Mandant, WaageId, Waage, ProviderName, ConnectionString, MaxGewicht, Masseeinheit, Decimalstellen, Aktiv)
VALUES (1, 1, 'Waage WE', 'belnetor.Waage.MettlerToledo, belnetor.Waage.MettlerToledo.ICSS4__ICS6__TCPIPProvider', 'IPAddress=127.0.0.1;Port=4711;Timeout=3000;WaageNummer=1', 60, 'kg', 3, -1)
GO
