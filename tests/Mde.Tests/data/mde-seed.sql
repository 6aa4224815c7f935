-- Seed for the MDE data jobs of 010 (MDE-01 .. MDE-03): document types, a target (Soll) document of the ERP
-- and a goods receipt captured on device MDE01 against it, as the MdeNext server writes them.
-- Runs on every start of the host runner: each block first removes its rows.
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft = 250200449
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200449, 0, '*', '-1', 0)
GO
DELETE FROM abaMdeBelegarten WHERE Kennzeichen IN ('WE', 'WES')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstEKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung) VALUES ('WE', 'Wareneingang', -1, 0, -1, 1, 'ELS', -1)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstEKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen) VALUES ('WES', 'Wareneingang Soll', -1, -1, -1, 2, 'EB')
GO
DELETE FROM abaMdeBelege WHERE MachineID IN ('MDE01', 'ERP')
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID IN ('MDE01', 'ERP')
GO
DELETE FROM abaMdeBelegePositionenReferenz WHERE MachineID IN ('MDE01', 'ERP')
GO
DELETE FROM abaMdeBelegePositionenReferenzCh WHERE MachineID IN ('MDE01', 'ERP')
GO
DELETE FROM abaMdeBelegePositionenReferenzSn WHERE MachineID IN ('MDE01', 'ERP')
GO
DELETE FROM abaMdeBelegePositionenLadungstraeger WHERE MachineID IN ('MDE01', 'ERP')
GO
DELETE FROM abaMdeBelegeLadungstraeger WHERE MachineID IN ('MDE01', 'ERP')
GO
DELETE FROM abaMdeBelegeBilder WHERE MachineID IN ('MDE01', 'ERP')
GO
-- the target document (Soll) the ERP prepared: purchase order 4711 of supplier L10001
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, Belegjahr)
VALUES ('ERP', 1, 0, 2612170001, 'WES', 'Wareneingang Soll', 'EB', 'L10001', '2026-12-17', 'sa', 0, -1, -1, 0, 0, '4711', 4711, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, Status)
VALUES (1, 'ERP', 0, 2612170001, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 0)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, Status)
VALUES (1, 'ERP', 0, 2612170001, 2, 2, 'A-200', 'Motor 230V', 2, 'Stk', 2, 0, 0)
GO
-- the goods receipt captured on device MDE01 (session 7) against the target document
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, Standort, Arbeitsplatz, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, Belegjahr, ReferenzMachineId, ReferenzSessionId, ReferenzMdeBelId, Memo, MdeErfassungBeginn, MdeErfassungEnde)
VALUES ('MDE01', 1, 7, 2612180001, 'HQ', 'AP1', 'WE', 'Wareneingang', 'ELS', 'L10001', '2026-12-18', 'mde1', 0, 0, 0, 0, 0, '4711', 4711, 2026, 'ERP', 0, 2612170001, 'Lieferschein 88', '2026-12-18 07:10:00', '2026-12-18 07:14:30')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, Chargenpflicht, Nachweispflicht, Status, SollbelegBelPosId)
VALUES (1, 'MDE01', 7, 2612180001, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, -1, 0, 0, 1)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, Chargenpflicht, Nachweispflicht, Status, SollbelegBelPosId)
VALUES (1, 'MDE01', 7, 2612180001, 2, 2, 'A-200', 'Motor 230V', 2, 'Stk', 2, 0, 11, 0, -1, 0, 2)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, Referenznummer, IstVerarbeitet)
VALUES (1, 7, 2612180001, 1, 101, 0, 'MDE01', 5, 5, 0, 4711, '4711', 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, Referenznummer, IstVerarbeitet)
VALUES (1, 7, 2612180001, 2, 102, 0, 'MDE01', 2, 2, 0, 4711, '4711', 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzCh (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosChID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Charge, Menge, Verfallsdatum)
VALUES (1, 7, 2612180001, 1, 1, 101, 0, 'MDE01', 'CH-2612', 5, '2027-06-30')
GO
INSERT INTO abaMdeBelegePositionenReferenzSn (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosSnID, ReferenzBelPosID, MachineID, ReferenzBelPosStID, Seriennummer)
VALUES (1, 7, 2612180001, 2, 1, 102, 'MDE01', 0, 'SN-0001')
GO
INSERT INTO abaMdeBelegePositionenReferenzSn (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosSnID, ReferenzBelPosID, MachineID, ReferenzBelPosStID, Seriennummer)
VALUES (1, 7, 2612180001, 2, 2, 102, 'MDE01', 0, 'SN-0002')
GO
INSERT INTO abaMdeBelegePositionenLadungstraeger (Mandant, SessionID, MdeBelID, MdeBelPosID, Ladungstraeger, Typ, MachineID, IstHauptLadungstraeger, Anzahl)
VALUES (1, 7, 2612180001, 1, 'EURO', 0, 'MDE01', -1, 1)
GO
INSERT INTO abaMdeBelegeLadungstraeger (Mandant, SessionID, MdeBelID, MachineID, Ladungstraeger, Verursacher, IstHauptLadungstraeger, Anzahl)
VALUES (1, 7, 2612180001, 'MDE01', 'EURO', 0, -1, 1)
GO
INSERT INTO abaMdeBelegeBilder (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, Bild, BildTyp, BildText)
VALUES (1, 'MDE01', 7, 2612180001, 0, X'89504E47', 0, 'Lieferschein')
GO
-- MDE configuration: user mde1 of group LAGER at workstation AP1, allowed document type WE
DELETE FROM abaMdeUser WHERE UserName IN ('mde1', 'mde2')
GO
INSERT INTO abaMdeUser (UserName, Description, Gruppe, Passwort, Aktiv, Sprache, Mitarbeiternummer, DruckerEK) VALUES ('mde1', 'Lager 1', 'LAGER', 'geheim', -1, 'DE', '100', 'EK-Drucker')
GO
DELETE FROM abaMdeUserGruppen WHERE Gruppe = 'LAGER'
GO
INSERT INTO abaMdeUserGruppen (Mandant, Gruppe, Matchcode, DruckerEK, Aktiv) VALUES (1, 'LAGER', 'Lager', 'EK-Gruppe', -1)
GO
DELETE FROM abaMdeArbeitsplaetze WHERE Mandant = 1 AND Arbeitsplatz = 'AP1'
GO
INSERT INTO abaMdeArbeitsplaetze (Mandant, Arbeitsplatz, Matchcode, DruckerEK, Aktiv) VALUES (1, 'AP1', 'Wareneingang Tor 1', 'EK-AP1', -1)
GO
DELETE FROM abaMdeBelegartenUser WHERE Mandant = 1 AND Kennzeichen = 'WE'
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv, DruckerPps) VALUES (1, 'WE', 'mde1', 'AP1', -1, 'PPS-1')
GO
-- the device MDE01 as the MdeNext server registered it
DELETE FROM abaMdeGeraete WHERE MachineID = 'MDE01'
GO
INSERT INTO abaMdeGeraete (MachineID, AppName, AppVersion, Bearbeiter) VALUES ('MDE01', 'MDE Belege', '3.0.0', 'mde1')
GO
-- ERP lists: browser 1 shows the open target documents of type WES
DELETE FROM abaMdeBrowser WHERE ID = 1
GO
INSERT INTO abaMdeBrowser (ID, LISTID, Caption, [Table], Clause) VALUES (1, 1, 'Offene Bestellungen', 'abaMdeBelege', 'IstSollBeleg = -1')
GO
DELETE FROM abaMdeBrowserFields WHERE ID = 1
GO
INSERT INTO abaMdeBrowserFields (ID, LISTID, [INDEX], Caption, FieldName, ColumnWidth, Alignment, Datatype) VALUES (1, 1, 0, 'Beleg', 'Referenznummer', 100, 0, 0)
GO
INSERT INTO abaMdeBrowserFields (ID, LISTID, [INDEX], Caption, FieldName, ColumnWidth, Alignment, Datatype) VALUES (1, 1, 1, 'Lieferant', 'Empfaenger', 300, 0, 0)
GO
UPDATE abaMdeBelegarten SET SollBelegBrowserID = 1 WHERE Kennzeichen = 'WES'
GO
-- inventory: count list 3 of 2026 exists in the ERP, count list 9 does not any more
DELETE FROM KHKIVBelege WHERE Mandant = 1 AND ZaehllisteID IN (3, 9)
GO
INSERT INTO KHKIVBelege (Mandant, Jahr, ZaehllisteID, Zaehlliste, Zaehldatum, IstVerbucht) VALUES (1, 2026, 3, 'Inventur Halle 1', '2026-12-31', 0)
GO
DELETE FROM abaMdeIVLagerplaetze WHERE Mandant = 1
GO
INSERT INTO abaMdeIVLagerplaetze (Mandant, ZaehllisteID, Jahr, PlatzID, Zaehlliste) VALUES (1, 9, 2025, 12, 'Inventur 2025')
GO
-- picking store refill settings and a picture of the ERP side
DELETE FROM abaMdeKommLagerEinstellungen WHERE Mandant = 1
GO
INSERT INTO abaMdeKommLagerEinstellungen (Mandant, Matchcode, MengeberechnungModus, IstAutoProzess, LagerplatzIdZiel, LagerkennungZiel, MdeBelegkennzeichen, Aktiv) VALUES (1, 'Kommissionierlager auffuellen', 0, -1, 21, 'KOM', 'LU', -1)
GO
DELETE FROM abaMdeSage100Bilder WHERE Mandant = 1
GO
INSERT INTO abaMdeSage100Bilder (Mandant, MdeBildId, Verursachertyp, VerursacherId, VerursacherSubId, Bild, BildTyp, BildText) VALUES (1, 1, 0, 4711, 1, X'89504E47', 0, 'Wareneingang 4711')
GO
-- articles of the documents (stock-managed)
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer IN ('A-100', 'A-200')
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Bezeichnung1, Artikelgruppe, Basismengeneinheit, DezimalstellenBasis, Lagerfuehrung) VALUES (1, 'A-100', 'Schraube M6', 'KLEIN', 'Stk', 0, -1)
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Bezeichnung1, Artikelgruppe, Basismengeneinheit, DezimalstellenBasis, Lagerfuehrung) VALUES (1, 'A-200', 'Motor 230V', 'MOTOR', 'Stk', 0, -1)
GO
-- the ERP purchase document types the MDE types post into (074): goods receipt ELS books stock in, order EB
DELETE FROM ELBELOREKBelegarten WHERE Kennzeichen IN ('ELS', 'EB')
GO
INSERT INTO ELBELOREKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe)
VALUES ('EB', 'Bestellung', 0, 1, -1, 1, 0, 0, 0, 0, 0),
       ('ELS', 'Wareneingang', 0, 1, 0, 0, -1, 1, -1, 1, 0)
GO
-- the MDE document types carry an (empty) command line, as the configuration writes it
UPDATE abaMdeBelegarten SET Command = '' WHERE Kennzeichen IN ('WE', 'WES')
GO
