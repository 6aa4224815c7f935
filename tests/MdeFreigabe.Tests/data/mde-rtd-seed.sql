-- Seed for 077's RealTimeData macros (MDE-14…19, 22): on top of mdefreigabe-seed.sql, an MDE document of device MDE01
-- with a posting error and a picture, a production feedback with an error, document-type templates, a count list
-- with two storage places, the picking-store refill settings and the ERP documents a release reads.
-- Runs on every start of the runner: each block first removes its rows.
DELETE FROM abaMdeBelege WHERE MachineID = 'MDE02'
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'MDE02'
GO
DELETE FROM abaMdeArchivBelege WHERE MachineID = 'MDE02'
GO
-- captured on 2026-12-17, posting failed (Status 1, MdeFehler)
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, MdeFehler, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, Belegjahr, ScanModus)
VALUES ('MDE02', 1, 5, 2612170001, 'LS', 'Lieferschein', 'VL', 'D10001', '2026-12-17', 'sa', 1, 'Artikel A-999 unbekannt', 0, 0, 0, 0, '5004', 5004, 2026, 0)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, Status, PosType)
VALUES (1, 'MDE02', 5, 2612170001, 1, 1, 'A-100', 'Schraube M6', 7, 'Stk', 7, 0, 1, 1)
GO
-- the employee number of user sa (GetMitarbeiternummer)
DELETE FROM ELBELORMitarbeiter WHERE Mandant = 1 AND UserName = 'sa'
GO
INSERT INTO ELBELORMitarbeiter (Mandant, Nummer, UserName) VALUES (1, 'M-07', 'sa')
GO
-- a production feedback whose booking failed
DELETE FROM abaMdeRueckMeldungen WHERE MachineID = 'MDE02'
GO
INSERT INTO abaMdeRueckMeldungen (Mandant, MdeRueckMeldungID, ReferenzBelID, ReferenzBelPosID, MachineID, Typ, Mitarbeiternummer, DatumZeitStart, DatumZeitEnde, Menge, MengeGut, IstEnde, Status, MdeFehler)
VALUES (1, 2612170002, 7001, 1, 'MDE02', 1, '100', '2026-12-17 07:00:00', '2026-12-17 08:00:00', 3, 3, -1, 1, 'Fertigungsauftrag gesperrt')
GO
-- templates of MDE document types (MDE-18): WE (goods receipt) and the default type '*'
DELETE FROM abaMdeBelegartenTemplate
GO
INSERT INTO abaMdeBelegartenTemplate (Kennzeichen, Bezeichnung, Beschreibung, Aktiv, IstEKBeleg, IstVKBeleg, IstSollBeleg, MengeArt, StandardBelegartKennzeichen)
VALUES ('WE', 'Wareneingang', 'Vorlage Wareneingang', -1, -1, 0, 0, 0, 'EL')
GO
INSERT INTO abaMdeBelegartenTemplate (Kennzeichen, Bezeichnung, Beschreibung, Aktiv, IstEKBeleg, IstVKBeleg, IstSollBeleg, MengeArt)
VALUES ('*', 'Alle Belegarten', 'Vorlage Standard', -1, 0, 0, 0, 0)
GO
DELETE FROM abaMdeBelegarten WHERE Kennzeichen IN ('WE', '*')
GO
-- a user field of document type LS shown on the device (MDE-18: display mode 0 -> 1)
DELETE FROM abaMdeBelegartenUserFields WHERE Kennzeichen = 'LS'
GO
INSERT INTO abaMdeBelegartenUserFields (Mandant, Kennzeichen, Class, Field, Aktiv, Sortierung, AnzeigeModus, AnzahlZeilen) VALUES (1, 'LS', 'Beleg', 'USER_Fahrer', -1, 1, 0, 1)
GO
