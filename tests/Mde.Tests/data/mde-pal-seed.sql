-- MDE pallet postings (078, MDE-25…27), on top of mde-seed.sql: the captured goods receipt MDE01/7/2612180001 is
-- booked again as a stock correction (type WEK), as production feedback (FM), as a total completion (GF1) and as a
-- collective document, each document of the kind its pallet builder takes; shipping unit 5000001 of article A-100 lies
-- on place 11.
DELETE FROM abaMdeBelegarten WHERE Kennzeichen IN ('WEK', 'RMP', 'GFP', 'SAM')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('WEK', 'Lagerkorrektur Paletten', -1, 0, -1, 3, 'ELS', 1, 'BewegungsartEntnahme:=KE;BewegungsartZugang:=KZ;KorrekturModus:=0')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstPpsRueckmeldung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung)
VALUES ('RMP', 'Rückmeldung Paletten', -1, -1, 0, -1, 4, 'FM', 1)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstPpsRueckmeldung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung)
VALUES ('GFP', 'Gesamtfertigmeldung Paletten', -1, -1, 0, -1, 5, 'GF1', 1)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstEKBeleg, IstSammelbeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung)
VALUES ('SAM', 'Sammelbeleg Paletten', -1, -1, 0, -1, 6, 'ELS', 1)
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'MDE01' AND MdeBelID BETWEEN 2612180101 AND 2612180104
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'MDE01' AND MdeBelID BETWEEN 2612180101 AND 2612180104
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr, FaBelID)
VALUES ('MDE01', 1, 7, 2612180101, 'WEK', 'Lagerkorrektur Paletten', 'ELS', '2026-12-18', 'mde1', 0, 0, 0, 0, 0, 2026, 0),
       ('MDE01', 1, 7, 2612180102, 'RMP', 'Rückmeldung Paletten', 'FM', '2026-12-18', 'mde1', 0, 0, 0, 0, 0, 2026, 0),
       ('MDE01', 1, 7, 2612180103, 'GFP', 'Gesamtfertigmeldung Paletten', 'GF1', '2026-12-18', 'mde1', 0, 0, 0, 0, 0, 2026, 0),
       ('MDE01', 1, 7, 2612180104, 'SAM', 'Sammelbeleg Paletten', 'ELS', '2026-12-18', 'mde1', 0, 0, 0, 0, -1, 2026, 0)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, Chargenpflicht, Nachweispflicht, Status)
VALUES (1, 'MDE01', 7, 2612180101, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 0, 0, 0),
       (1, 'MDE01', 7, 2612180102, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 0, 0, 0),
       (1, 'MDE01', 7, 2612180103, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 0, 0, 0),
       (1, 'MDE01', 7, 2612180104, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 0, 0, 0)
GO
-- the count of place 11 for count list 3 (mde-seed.sql), as an inventory document whose receiver is the list
DELETE FROM abaMdeBelegarten WHERE Kennzeichen = 'INP'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstInventur, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung)
VALUES ('INP', 'Inventur Paletten', -1, 0, -1, 7, 'INV', 0)
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'MDE01' AND MdeBelID = 2612180105
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'MDE01' AND MdeBelID = 2612180105
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('MDE01', 1, 7, 2612180105, 'INP', 'Inventur Paletten', 'INV', '3', '2026-12-18', 'mde1', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, Chargenpflicht, Nachweispflicht, Status)
VALUES (1, 'MDE01', 7, 2612180105, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 0, 0, 0)
GO
-- missing stock booked from an MDE document (079, MDE-28): the articles' variants and the receipt movement ZM
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer IN ('A-100', 'A-200')
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID) VALUES (1, 'A-100', 0), (1, 'A-200', 0)
GO
DELETE FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'ZM'
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'ZM', 'Zugang manuell', 1)
GO
-- the MDE documents' place 11
DELETE FROM ELBELORLagerplaetze WHERE Mandant = 1 AND PlatzID = 11
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (11, 1, 'HL', 1, 0, 0, 1, 'HL;1;0;0', 'Hauptlager Regal 1', 0, 0)
GO
-- count list 3 (mde-seed.sql): position 1 counts A-100 on place 11, and shipping unit 5000001 was counted on it
-- (079, MDE-29); position 2 (A-200) has no shipping unit
DELETE FROM KHKIVBelegePositionen WHERE Mandant = 1 AND ZaehllisteID = 3
GO
INSERT INTO KHKIVBelegePositionen (Mandant, ZaehllisteID, Position, PlatzId, Artikelnummer, AuspraegungID, Istbestand) VALUES (1, 3, 1, 11, 'A-100', 0, 5), (1, 3, 2, 11, 'A-200', 0, 2)
GO
DELETE FROM abaIVPaletten WHERE Mandant = 1 AND ZaehllisteID = 3
GO
INSERT INTO abaIVPaletten (Mandant, ZaehllisteID, Position, Versandeinheit, Belegjahr, LagerplatzID, IstInBestand) VALUES (1, 3, 1, 5000001, 2026, 11, -1)
GO
