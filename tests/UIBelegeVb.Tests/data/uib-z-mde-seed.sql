-- Seed for VUI-07 (post-import during the MDE build): supplier L10001, article A-100, the ERP goods receipt type ELS,
-- and the MDE goods receipt UIWE that the document import makes from line 2 of lieferschein.csv (staged as import 900):
-- its property UiBelegReferenz points at the staging row, whose delivery-note number the post-import copies onto the
-- ERP document. Runs on every start of the host runner: each block first removes its rows.
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'L10001'
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, IstGesperrt, Aktiv) VALUES ('L10001', 'K', 1, 'Schrauben Maier', 210, 0, -1)
GO
DELETE FROM ELBELORAdressen WHERE Mandant = 1 AND Adresse = 210
GO
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1) VALUES (210, 1, 'Schrauben Maier AG')
GO
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Basismengeneinheit, DezimalstellenBasis, Verkaufsmengeneinheit, DezimalstellenVK, UmrechnungsfaktorVK, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Aktiv)
VALUES ('A-100', 1, 'Schraube M6', 'Stk', 0, 'Stk', 0, 1, 'Stk', 0, 1, 0, -1)
GO
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, Hauptlieferant, Wiederbeschaffungszeit) VALUES ('A-100', 1, 0, 'L10001', 5)
GO
DELETE FROM ELBELOREKBelegarten WHERE Kennzeichen = 'ELS'
GO
INSERT INTO ELBELOREKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe)
VALUES ('ELS', 'Lieferschein', 0, 1, 0, 0, -1, 1, 0, 0, 0)
GO
DELETE FROM abaUIBelege WHERE Mandant = 1 AND ImportID = 900
GO
INSERT INTO abaUIBelege (Mandant, ImportID, ID, ImportDateiName, ImportDatum, Importdefinition, Empfaenger, Referenznummer, Artikelnummer, Menge, Charge)
VALUES (1, 900, 2, 'lieferschein.csv', '2026-12-18 08:00:00', 'Lieferschein', 'L10001', 'LS-88', 'A-100', 5, '')
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'UISRV'
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'UISRV'
GO
DELETE FROM abaMdeBelegePositionenReferenz WHERE MachineID = 'UISRV'
GO
DELETE FROM abaMdeBelegeEigenschaften WHERE MachineID = 'UISRV'
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('UISRV', 1, 0, 2612180900, 'UIWE', 'Wareneingang Import', 'ELS', 'L10001', '2026-12-18', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, Status)
VALUES (1, 'UISRV', 0, 2612180900, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612180900, 1, 0, 0, 'UISRV', 5, 5, 0, 0, 0)
GO
INSERT INTO abaMdeBelegeEigenschaften (Mandant, MachineID, SessionID, MdeBelID, Eigenschaft, Wert)
VALUES (1, 'UISRV', 0, 2612180900, 'UiBelegReferenz', 'ImportID=900;ID=2')
GO
