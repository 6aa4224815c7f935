-- Seed for the MDE scheduled tasks of 006 (TASK-04, TASK-09): MDE document types, three captured documents of
-- device MDE01 (one processed long ago, one processed lately, one old but not processed) and a sales order
-- waiting for release to the handhelds in the view abavwMdeFreigabeTest.
-- Runs on every start of the runner: each block first removes its rows.
DELETE FROM abaMdeBelegarten WHERE Kennzeichen IN ('LS', 'KOS')
GO
-- LS is posted by the processing task (TASK-11) with 074's document builder
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, IstAutoVerarbeiten, Command) VALUES ('LS', 'Lieferschein', -1, 0, -1, 1, 'VL', -1, 'Version:=Sage100;type:=belnetor.Sage100.Wawi.Mde, belnetor.Sage100.Wawi.Mde.Builders.MdeBuildAbf')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen) VALUES ('KOS', 'Kommissionierung Soll', -1, -1, -1, 2, 'VA')
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'MDE01'
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'MDE01'
GO
DELETE FROM abaMdeHistorieBelege WHERE MachineID = 'MDE01'
GO
DELETE FROM abaMdeHistorieBelPos WHERE MachineID = 'MDE01'
GO
-- processed on 2026-03-02: older than the 90 days the history task keeps
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, Belegjahr)
VALUES ('MDE01', 1, 3, 2603020001, 'LS', 'Lieferschein', 'VL', 'D10001', '2026-03-02', 'sa', 0, 0, -1, -1, 0, '5001', 5001, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, Status)
VALUES (1, 'MDE01', 3, 2603020001, 1, 1, 'A-100', 'Schraube M6', 10, 'Stk', 10, 10, 0)
GO
-- processed on 2026-12-10: recent, stays
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, Belegjahr)
VALUES ('MDE01', 1, 3, 2612100001, 'LS', 'Lieferschein', 'VL', 'D10001', '2026-12-10', 'sa', 0, 0, -1, -1, 0, '5002', 5002, 2026)
GO
-- captured on 2026-02-01 but not processed (an error on posting): stays
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, Belegjahr)
VALUES ('MDE01', 1, 3, 2602010001, 'LS', 'Lieferschein', 'VL', 'D10001', '2026-02-01', 'sa', 0, 0, 0, -1, 0, '5003', 5003, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, Status)
VALUES (1, 'MDE01', 3, 2602010001, 1, 1, 'A-100', 'Schraube M6', 3, 'Stk', 3, 0, 0)
GO
-- sales order 6001 (document type VA) due today, to be released as a picking target document
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen IN ('VA', 'VL')
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen) VALUES ('VA')
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen) VALUES ('VL')
GO
DROP VIEW IF EXISTS abavwMdeFreigabeTest
GO
CREATE VIEW abavwMdeFreigabeTest AS
SELECT 1 AS Mandant, 'B1' AS BatchID, 6001 AS BelId, 1 AS BelPosId, 'VA' AS Belegkennzeichen, 'KOS' AS MdeBelegkennzeichen, 'sa' AS MdeUserDestination, '2026-12-18' AS Liefertermin, 4 AS MengeBasis
GO
-- production order 7001 due today, to be released as a production target document
DROP VIEW IF EXISTS abavwMdeFreigabePpsTest
GO
CREATE VIEW abavwMdeFreigabePpsTest AS
SELECT 1 AS Mandant, 'B2' AS BatchID, 7001 AS BelId, 1 AS BelPosId, 'PPS' AS MdeBelegkennzeichen, 'sa' AS MdeUserDestination, '2026-12-18' AS Sollstarttermin
GO
-- two production time feedbacks of device MDE01 booked into the ERP (FARueckMeldungID): one ended on 2026-03-01
-- (older than 90 days), one on 2026-12-15
DELETE FROM abaMdeRueckMeldungen WHERE MachineID = 'MDE01'
GO
DELETE FROM abaMdeHistorieRueckmeldungen WHERE MachineID = 'MDE01'
GO
INSERT INTO abaMdeRueckMeldungen (Mandant, MdeRueckMeldungID, ReferenzBelID, ReferenzBelPosID, MachineID, Typ, Mitarbeiternummer, DatumZeitStart, DatumZeitEnde, Menge, MengeGut, IstEnde, FARueckMeldungID, Status)
VALUES (1, 2603010001, 7001, 1, 'MDE01', 0, '100', '2026-03-01 08:00:00', '2026-03-01 10:00:00', 5, 5, -1, 900, 0)
GO
INSERT INTO abaMdeRueckMeldungen (Mandant, MdeRueckMeldungID, ReferenzBelID, ReferenzBelPosID, MachineID, Typ, Mitarbeiternummer, DatumZeitStart, DatumZeitEnde, Menge, MengeGut, IstEnde, FARueckMeldungID, Status)
VALUES (1, 2612150001, 7001, 1, 'MDE01', 0, '100', '2026-12-15 08:00:00', '2026-12-15 09:00:00', 2, 2, 0, 901, 0)
GO
-- a finished time feedback not yet booked into the ERP (TASK-12)
INSERT INTO abaMdeRueckMeldungen (Mandant, MdeRueckMeldungID, ReferenzBelID, ReferenzBelPosID, MachineID, Typ, Mitarbeiternummer, DatumZeitStart, DatumZeitEnde, Menge, MengeGut, IstEnde, Status)
VALUES (1, 2612180001, 7001, 1, 'MDE01', 1, '100', '2026-12-18 07:00:00', '2026-12-18 08:00:00', 3, 3, -1, 0)
GO
