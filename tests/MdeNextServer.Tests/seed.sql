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
-- Captured documents of a user (abaMdeUser.IstBelegView): the shipped view abavwMdeErfassteBelege (160/sql).
INSERT INTO abaMdeUser (UserName, Description, Mitarbeiternummer, Aktiv, Standort, IstBelegView) VALUES ('mde1', 'Lager 1', '4711', -1, NULL, 'abavwMdeErfassteBelege')
GO
INSERT INTO abaMdeFarben (ID, FarbeId, Bezeichnung, FarbeIdHex) VALUES (1, 255, 'Rot', '#FF0000')
GO
INSERT INTO abaMdeArbeitsplaetze (Mandant, Arbeitsplatz, Matchcode, Aktiv) VALUES (1, 'AP1', 'Wareneingang', -1)
GO
INSERT INTO abaLadungstraeger (Mandant, Ladungstraeger, Bezeichnung, Matchcode, Aktiv, Typ, IstMDE) VALUES (1, 'EUR', 'Europalette', 'EUR', -1, 0, -1)
GO
-- Data source of the open target documents of type WE (abaMdeBelegarten.SollbelegView): the shipped view abavwAbfSollBelege (153/sql).
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstSollBeleg, Aktiv, SollbelegView) VALUES ('WE', 'Wareneingang', -1, -1, 'abavwAbfSollBelege')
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
-- Bill of materials: B-200 = 2 x A-100.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, Lagermengeneinheit, Verkaufsmengeneinheit, DezimalstellenBasis, DezimalstellenLager, Stuecklistentyp, Aktiv)
VALUES ('B-200', 1, 'Baugruppe', 'BAUGRUPPE', 'Stk', 'Stk', 'Stk', 0, 0, 1, -1)
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, EANNummer) VALUES ('B-200', 1, 1, NULL)
GO
INSERT INTO ELBELORArtikelStueckliste (Stueckliste, Element, Mandant, AuspraegungID, Menge, Sortierung) VALUES ('B-200', 'A-100', 1, 0, 2, 1)
GO
INSERT INTO ELBELORVariantenAnzeigeTexte (Mandant, AuspraegungID, AuspraegungText) VALUES (1, 0, 'Standard')
GO
INSERT INTO ELBELORVariantenAnzeigeTexte (Mandant, AuspraegungID, AuspraegungText) VALUES (1, 1, 'Standard')
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 1, 10, 'A-100', 0, NULL, 40)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 2, 11, 'A-100', 0, NULL, 7)
GO
INSERT INTO ELBELORLagerorte (Mandant, Lagerkennung, Bezeichnung, IstSperrlager) VALUES (1, 'HL', 'Hauptlager', 0)
GO
-- Production order 9001 for B-200, released (eingelastet), not finished.
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Belegjahr, Belegnummer, Artikelnummer, AuspraegungID, Matchcode, Projekt, Fertigungmenge, Istmenge, PlatzID, IstEingelastet, IstBeendet)
VALUES (9001, 1, 2026, 9001, 'B-200', 1, 'FA Baugruppe', 'P-1', 10, 0, 10, -1, 0)
GO
INSERT INTO abaAnalysenMerkmale (Mandant, MerkmalID, Bezeichnung, Nks, Type, Aktiv) VALUES (1, 1, 'Länge mm', 1, 0, -1)
GO
INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, MerkmalID, AuspraegungID, SollwertNum, MDE, Aktiv) VALUES (1, 'A-100', 1, 0, 30, -1, -1)
GO
-- Pallet (NVE) 3400001 on bin 10 with 12 x A-100.
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, LagerplatzID, IstInBestand, IstGeloescht) VALUES (1, 3400001, 2026, 10, -1, 0)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, MengeBasis) VALUES (1, 3400001, 2026, 1, 'A-100', 0, 12)
GO
-- Event of document type WE: the shipped quantity check abaspAbfMengePruefen (153/sql) against purchase process 802,
-- where 5 x A-100 are ordered and none delivered.
INSERT INTO ELBELOREKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert, GGRetour)
VALUES (1, 802, 8021, 0, 0, 'A-100', 0, 5, 0, 0)
GO
INSERT INTO abaMdeBelegartenEvents (Mandant, Kennzeichen, Priority, Event, StoredProcedure, Aktiv) VALUES (1, 'WE', 1, 'PositionSpeichern', 'abaspAbfMengePruefen', -1)
GO
-- Sales order process 801 of customer D10001: 5 x A-100 ordered, 1 delivered.
INSERT INTO ELBELORAdressen (Adresse, Mandant) VALUES (501, 1)
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, Aktiv) VALUES ('D10001', 'D', 1, 'Kunde Nord', 501, -1)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, GGBestellt, GGBestelltWirkung) VALUES ('VAB', -1, 1)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, A1Name1, A1Ort) VALUES (1, 8011, 'VAB', 'Kunde Nord', 'Kiel')
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 8011, 801)
GO
INSERT INTO ELBELORVKVorgaenge (Mandant, VorID, Matchcode, Empfaenger, GGErfuellt) VALUES (1, 801, 'Auftrag Kunde Nord', 'D10001', 0)
GO
INSERT INTO ELBELORVKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert, GGRetour)
VALUES (1, 801, 1, 0, 0, 'A-100', 0, 5, 1, 0)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID) VALUES (1, 8011, 80111, 1)
GO
-- Batch C-1 of A-100 (8 on bin 11) and serial numbers SN-1/SN-2 of A-100 on bin 11.
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus) VALUES (1, 'A-100', 0, 'C-1', '2027-06-30', 3)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 3, 11, 'A-100', 0, 'C-1', 8)
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Charge, Bestand) VALUES (1, 4, 11, 'A-100', 0, NULL, 2)
GO
INSERT INTO ELBELORLagerplatzbestaendeSerienNr (Mandant, BestandsID, Seriennummer) VALUES (1, 4, 'SN-1')
GO
INSERT INTO ELBELORLagerplatzbestaendeSerienNr (Mandant, BestandsID, Seriennummer) VALUES (1, 4, 'SN-2')
GO
-- Count list 77 (inventory) with bin 10, where 3 x A-100 were counted already.
INSERT INTO KHKIVBelege (Zaehlliste, Jahr, Mandant, Zaehldatum, IstVerbucht, ZaehllisteID) VALUES ('Inventur Halle 1', 2026, 1, '2026-12-31', 0, 77)
GO
INSERT INTO abaMdeIVLagerplaetze (Mandant, ZaehllisteID, Jahr, PlatzID, Zaehlliste) VALUES (1, 77, 2026, 10, 'Inventur Halle 1')
GO
INSERT INTO KHKIVBelegePositionen (Mandant, ZaehllisteID, PlatzId, Artikelnummer, AuspraegungID, Istbestand) VALUES (1, 77, 10, 'A-100', 0, 3)
GO
-- Production step 10 (active) on workstation M1 (active) and M2 (inactive).
INSERT INTO ELBELORPpsArbeitsgaenge (Arbeitsgangnummer, Mandant, Bezeichnung1, Matchcode, Arbeitsplatznummer, Aktiv) VALUES ('10', 1, 'Montage', 'MONTAGE', 'M1', -1)
GO
INSERT INTO ELBELORPpsArbeitsplaetze (Arbeitsplatznummer, Mandant, Bezeichnung1, Matchcode, Aktiv) VALUES ('M1', 1, 'Montageplatz 1', 'M1', -1)
GO
INSERT INTO ELBELORPpsArbeitsplaetze (Arbeitsplatznummer, Mandant, Bezeichnung1, Matchcode, Aktiv) VALUES ('M2', 1, 'Montageplatz 2', 'M2', 0)
GO
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, Typ, PartnerId) VALUES (1001, 0, 1, 'Firmenname', 'Muster GmbH', 0, '')
GO
INSERT INTO abaReservierungen (Mandant, Type, PlatzID, Artikelnummer, AuspraegungID, MengeBasis, IstGeloescht, IstTemporaer) VALUES (1, 0, 10, 'A-100', 0, 6, 0, 0)
GO
INSERT INTO abaMdeBelegartenArtikel (ID, Mandant, Kennzeichen, Artikelnummer, AuspraegungID, Mengenvorschlag, Aktiv) VALUES (1, 1, 'WE', 'A-100', 0, 10, -1)
GO
-- Reported quantities of order 9001: 3 + 2 of B-200.
INSERT INTO ELBELORPpsRueckmeldungen (Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge) VALUES (1, 'B-200', 1, 9001, 0, 1, 3)
GO
INSERT INTO ELBELORPpsRueckmeldungen (Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge) VALUES (1, 'B-200', 1, 9001, 0, 1, 2)
GO
