-- Sales order 7201 (customer D72000, 5 x A-100) released to the handhelds: MDE target document 2612190201 of picking
-- type KOS refers to it (header and position reference). Released documents may not be edited (250200495).
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto = 'D72000'
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode) VALUES ('D72000', 'D', 1, 'MUSTERMANN')
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VVA'
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, Lagerbuchung, LagerbuchungWirkung) VALUES ('VVA', 'Lieferschein', -1, -1)
GO
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID = 7201
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz) VALUES (1, 7201, 'VVA', 7201, '2026-12-18', 2026, 2026012, 'D72000', 'EUR')
GO
DELETE FROM ELBELORVKBelegePositionen WHERE Mandant = 1 AND BelID = 7201
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis) VALUES (1, 7201, 7211, 1, 1, 'A-100', 'Schrank', 'Stk', 5, 5, 0, 0)
GO
DELETE FROM abaMdeBelegarten WHERE Kennzeichen = 'KOS'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstEKBeleg, IstKommissionierung, IstLagerbewegung, IstPPS, IstPpsVerladungVK, IstVersandVK, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen) VALUES ('KOS', 'Kommissionierung Soll', -1, 0, 0, 0, 0, 0, 0, -1, -1, 2, 'VVA')
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'ERP' AND MdeBelID = 2612190201
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, ReferenzTyp, Belegjahr)
VALUES ('ERP', 1, 0, 2612190201, 'KOS', 'Kommissionierung Soll', 'VVA', 'D72000', '2026-12-18', 'sa', 0, -1, 0, 0, 0, '7201', 7201, 'VK', 2026)
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'ERP' AND MdeBelID = 2612190201
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, Status)
VALUES (1, 'ERP', 0, 2612190201, 1, 1, 1, 'A-100', 'Schrank', 5, 'Stk', 5, 0, 0)
GO
DELETE FROM abaMdeBelegePositionenReferenz WHERE MachineID = 'ERP' AND MdeBelID = 2612190201
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, ReferenzTyp, IstVerarbeitet)
VALUES (1, 0, 2612190201, 1, 7211, 0, 'ERP', 5, 5, 0, 7201, 'VK', 0)
GO
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft = 250200495
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250200495, 0, '*', '-1', 0)
GO
