-- Seed for TASK-06 (BelegfreigabeKommLager), on top of mdefreigabe-seed.sql: the picking store KOMM (base place 20) is
-- filled from the main store HL (place 10, 50 pieces of A-100) for the released picking target document of device ERP
-- (4 pieces of A-100); settings row 1 of abaMdeKommLagerEinstellungen (by demand, target store from the settings)
-- writes the MDE target document of type KLF; row 2 names no target store (refused, the error mailed to the store).
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Bezeichnung1, Matchcode, Artikelgruppe, Basismengeneinheit, Lagermengeneinheit, DezimalstellenBasis, DezimalstellenLager, Lagerfuehrung, PlatzID, Aktiv)
VALUES (1, 'A-100', 'Schraube M6', 'SCHRAUBE', 'KLEIN', 'Stk', 'Stk', 0, 0, -1, 10, -1)
GO
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID) VALUES (1, 'A-100', 0)
GO
DELETE FROM ELBELORLagerorte WHERE Mandant = 1 AND Lagerkennung IN ('HL', 'KOMM')
GO
INSERT INTO ELBELORLagerorte (Mandant, Lagerkennung, Bezeichnung) VALUES (1, 'HL', 'Hauptlager'), (1, 'KOMM', 'Kommissionierlager')
GO
DELETE FROM ELBELORLagerplaetze WHERE Mandant = 1 AND PlatzID IN (10, 20)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur)
VALUES (10, 1, 'HL', 0, 0, 0, 0, 'HL', 'Hauptlager', 0, 0), (20, 1, 'KOMM', 0, 0, 0, 0, 'KOMM', 'Kommissionierlager', 0, 0)
GO
DELETE FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 9101, 10, 'A-100', 0, 50)
GO
DELETE FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'UM'
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'UM', 'Umlagerung', 0)
GO
DELETE FROM abaMdeBelegarten WHERE Kennzeichen = 'KLF'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen)
VALUES ('KLF', 'Kommissionierlager füllen', -1, -1, -1, 3, 'UM')
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'ERP' AND MdeBelID = 2612180201
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'ERP' AND MdeBelID = 2612180201
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, Liefertermin, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Referenznummer, ReferenzBelID, ReferenzTyp, Belegjahr)
VALUES ('ERP', 1, 0, 2612180201, 'KOS', 'Kommissionierung Soll', 'VA', 'D10001', '2026-12-18', '2026-12-18', 'sa', 0, -1, 0, 0, 0, '6001', 6001, 'VK', 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, Status, RowGuid)
VALUES (1, 'ERP', 0, 2612180201, 1, 1, 1, 'A-100', 0, 'Schraube M6', 4, 'Stk', 4, 0, 20, 20, 0, '6B1F4E1A-0C55-4D6B-9E10-261218020101')
GO
DELETE FROM abaMdeKommLagerEinstellungen WHERE Mandant = 1
GO
INSERT INTO abaMdeKommLagerEinstellungen (Id, Mandant, Matchcode, MengeberechnungModus, LagerplatzZuordnungZiellager, IstAutoProzess, LagerplatzIdZiel, LagerkennungZiel, MdeBelegkennzeichen, Lagerbewegungsart, ChargenMhdModus, SollbelegeLoeschen, StuecklistenAufloesen, LagerbestandQuellagerPruefen, LagerplaetzeInZielbelegZusammenfassen, AuffuellenAufLagerbestandsgrenze, MitVerkaufSollbelege, MitPpsSollbelege, MitKomSollbelege, MdeQuellbelegeFilternZiellager, MdeQuellbelegartenLieferterminZeitraumTage, FreigabeStatusZulaessigModusZiellager, Aktiv)
VALUES (1, 1, 'KOMM füllen', 0, 0, -1, 0, 'KOMM', 'KLF', 'UM', 0, 0, 0, 0, -1, 0, -1, 0, 0, 0, 0, 0, -1)
GO
INSERT INTO abaMdeKommLagerEinstellungen (Id, Mandant, Matchcode, MengeberechnungModus, LagerplatzZuordnungZiellager, IstAutoProzess, MdeBelegkennzeichen, Lagerbewegungsart, ChargenMhdModus, MitKomSollbelege, Aktiv, EMail)
VALUES (2, 1, 'ohne Ziel', 0, 0, 0, 'KLF', 'UM', 0, -1, -1, 'lager@example.com')
GO
