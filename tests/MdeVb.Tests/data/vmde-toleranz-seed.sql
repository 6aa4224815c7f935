-- Seed for VMDE-04 with a stock tolerance: type V-VT, as V-VS of vmde-seed.sql, books a correction receipt (movement
-- ZM) for a shortfall of A-100 within 100 %; shipping document 2612190031 of device VMDE takes 5 A-100 from place 11.
-- Loaded after vmde-seed.sql. Runs on every start of the host runner: each block first removes its rows.
DELETE FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'ZM'
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'ZM', 'Zugang Mengendifferenz', 1)
GO
DELETE FROM abaMdeBelegarten WHERE Kennzeichen = 'V-VT'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVersandVK, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command, ToleranzModus, ToleranzPruefung)
VALUES ('V-VT', 'Versand VK Toleranz', -1, 0, -1, 16, 'EVS', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildVersandVk', 1, 1)
GO
DELETE FROM abaMdeBelegartenToleranzen WHERE Kennzeichen = 'V-VT'
GO
INSERT INTO abaMdeBelegartenToleranzen (Kennzeichen, Mandant, KtoGruppe, Kto, Artikelgruppe, Artikelnummer, AuspraegungId, Mengeneinheit, UnterlieferungProzent, UeberlieferungProzent, Aktiv, AbweichenderModus)
VALUES ('V-VT', 1, '*', '*', '*', 'A-100', -1, 'Stk', 100, 100, -1, -1)
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'VMDE' AND MdeBelID = 2612190031
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'VMDE' AND MdeBelID = 2612190031
GO
DELETE FROM abaMdeBelegePositionenReferenz WHERE MachineID = 'VMDE' AND MdeBelID = 2612190031
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190031, 'V-VT', 'Versand VK Toleranz', 'EVS', 'L10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190031, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190031, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
