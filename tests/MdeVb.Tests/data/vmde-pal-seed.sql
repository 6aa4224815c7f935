-- Seed for 016's pallet jobs (VMDE-20 … VMDE-26): one MDE document type per pallet engine of 016 (Command names the
-- engine and its parameters) and one captured MDE document of device VMDP for each, referring to pallets 2001 … 2011
-- (shipping units of 2026) with article A-100 on place 11. Article, places and customer come from vmde-seed.sql.
-- Runs on every start of the host runner: each block first removes its rows.
-- the article's label and batch user fields the pallet label settings read (019's EtikettenConfigDataProvider)
-- movement type IU: the internal transfer of pallets the pallet manager books
DELETE FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'IU'
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'IU', 'Interne Umbuchung', 0)
GO
-- the company's SSCC settings (019's PalettenID2Versandeinheit): plant number (GLN) 4012345, reserve digit 3, so a new
-- pallet's 18-digit SSCC (340123450000000013 …) reads back unchanged from the bigint Versandeinheit
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft IN (250203920, 250203938)
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250203920, 0, '*', '4012345', 0), (1, 250203938, 0, '*', '3', 0)
GO
DELETE FROM abaPaletten WHERE Mandant = 1 AND Versandeinheit BETWEEN 2001 AND 2009
GO
DELETE FROM abaPalettenPos WHERE Mandant = 1 AND Versandeinheit BETWEEN 2001 AND 2009
GO
-- pallet 2001: 10 pieces of A-100 in stock on place 11, released; pallet 2002 the same, to be locked
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht, BewegungsId, Herstellungsdatum)
VALUES (1, 2001, 2026, 2001, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2002, 2026, 2002, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2003, 2026, 2003, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2004, 2026, 2004, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2005, 2026, 2005, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2006, 2026, 2006, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2007, 2026, 2007, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2008, 2026, 2008, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2009, 2026, 2009, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2010, 2026, 2010, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00'),
       (1, 2011, 2026, 2011, -1, 11, 3, -1, 0, 1, '2026-12-18 10:00:00')
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit)
VALUES (1, 2001, 2026, 1, 'A-100', 0, 'Schraube M6', 10, 0, 10, 'Stk', 'Stk'),
       (1, 2002, 2026, 1, 'A-100', 0, 'Schraube M6', 10, 0, 10, 'Stk', 'Stk'),
       (1, 2003, 2026, 1, 'A-100', 0, 'Schraube M6', 10, 0, 10, 'Stk', 'Stk'),
       (1, 2004, 2026, 1, 'A-100', 0, 'Schraube M6', 10, 0, 10, 'Stk', 'Stk'),
       (1, 2005, 2026, 1, 'A-100', 0, 'Schraube M6', 4, 0, 4, 'Stk', 'Stk'),
       (1, 2006, 2026, 1, 'A-100', 0, 'Schraube M6', 6, 0, 6, 'Stk', 'Stk'),
       (1, 2007, 2026, 1, 'A-100', 0, 'Schraube M6', 7, 0, 7, 'Stk', 'Stk'),
       (1, 2008, 2026, 1, 'A-100', 0, 'Schraube M6', 8, 0, 8, 'Stk', 'Stk'),
       (1, 2009, 2026, 1, 'A-100', 0, 'Schraube M6', 9, 0, 9, 'Stk', 'Stk'),
       (1, 2010, 2026, 1, 'A-100', 0, 'Schraube M6', 10, 0, 10, 'Stk', 'Stk'),
       (1, 2011, 2026, 1, 'A-100', 0, 'Schraube M6', 10, 0, 10, 'Stk', 'Stk')
GO
DELETE FROM abaMdeBelegarten WHERE Kennzeichen LIKE 'VP-%'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('VP-BE', 'Palettenbestand', -1, 0, -1, 30, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalBestand;Wirkung:=1'),
       ('VP-FG', 'Palette sperren', -1, 0, -1, 31, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalFreigabe;FreigabeStatus:=1'),
       ('VP-BK', 'Palettenbestand Korrektur', -1, 0, -1, 32, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalBestandKorrektur;BelegArtLagerEntnahme:=EV;BelegArtLagerzugang:=ZV'),
       ('VP-ND', 'Paletten nachdrucken', -1, 0, -1, 33, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalNachDruck'),
       ('VP-PP', 'Palette in Palette', -1, 0, -1, 34, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalInPalBuilder'),
       ('VP-ET', 'Palettenetikettierung', -1, 0, -1, 35, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalEtikettierung'),
       ('VP-EI', 'Palettenetikettierung Inventur', -1, 0, -1, 36, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalEtikettierungInventur')
GO
-- pallet in pallet on the purchase side: picked online, the follow-up MDE document of type VP-WE (goods receipt)
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstEKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command, OnlineKommissionierungModus)
VALUES ('VP-PE', 'Palette in Palette Einkauf', -1, 0, -1, 37, 'EVS', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalInPalEinkauf;MdeBelegart:=VP-WE', 1),
       ('VP-WE', 'Wareneingang', -1, 0, -1, 38, 'EVS', 0, '', 0)
GO
-- pallet in pallet on the sales side: picked online, the follow-up MDE document of type VP-LS (delivery note)
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command, OnlineKommissionierungModus)
VALUES ('VP-PV', 'Palette in Palette Verkauf', -1, 0, -1, 39, 'VVL', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalInPalVerkauf;MdeBelegart:=VP-LS', 1),
       ('VP-LS', 'Lieferschein Paletten', -1, 0, -1, 40, 'VVL', 0, '', 0)
GO
-- pallet in pallet in the stocktaking: counted online, the follow-up MDE document of type VP-IV
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstInventur, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command, OnlineKommissionierungModus)
VALUES ('VP-PI', 'Palette in Palette Inventur', -1, 0, -1, 41, '', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalInPalInventur;MdeBelegart:=VP-IV', 1),
       ('VP-IV', 'Inventur Paletten', -1, 0, -1, 42, '', 0, '', 0)
GO
-- online picking packing (mode 2) onto pallets, and a collective picking document split into target documents of type VP-KB
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSammelbeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command, OnlineKommissionierungModus)
VALUES ('VP-PO', 'Palette in Palette Online', -1, 0, 0, -1, 43, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PalInPalOnlineKomm', 2),
       ('VP-SB', 'Sammelbeleg Kommissionierung', -1, -1, 0, -1, 44, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.SammelbelegOnlineKomm;MdeBelegart:=VP-KB', 1),
       ('VP-KB', 'Kommissionierbeleg', -1, 0, 0, -1, 45, 'LU', 0, '', 0)
GO
-- PPS feedback of production order FA 1001 (pps-fa-seed.sql), finish-order code FM: per order (type 6, receipt onto a new pallet) and overall
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstPpsRueckmeldung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('VP-RM', 'PPS Rueckmeldung Palette', -1, -1, 0, -1, 46, 'FM', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PpsRueckmeldung;RueckmeldungsTyp:=6;CreatePalette:=1'),
       ('VP-GR', 'PPS Gesamtrueckmeldung', -1, -1, 0, -1, 47, 'FM', 0, 'type:=belnetor.OfficeLine.Wawi.Mde.Paletten, belnetor.OfficeLine.Wawi.Mde.Paletten.PpsGesamtRueckmeldung;CreatePalette:=1')
GO
-- the builder's mode (1: all scanned pallets into one new pallet)
UPDATE abaMdeBelegarten SET PalInPalWirkung = 1 WHERE Kennzeichen = 'VP-PP'
GO
-- the reprint and the builder print the labels of their target pallets
UPDATE abaMdeBelegarten SET IstDruckZielPalettenetikett = -1 WHERE Kennzeichen IN ('VP-ND', 'VP-PP', 'VP-ET')
GO
DELETE FROM abaMdeBelege WHERE MachineID = 'VMDP'
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'VMDP'
GO
DELETE FROM abaMdeBelegePositionenReferenz WHERE MachineID = 'VMDP'
GO
DELETE FROM abaMdeBelegePositionenReferenzPal WHERE MachineID = 'VMDP'
GO
-- PalBestand: pallet 2001 counted at 7 pieces
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190201, 'VP-BE', 'Palettenbestand', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190201, 1, 1, 1005, 'A-100', 'Schraube M6', 7, 'Stk', 7, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190201, 1, 0, 0, 'VMDP', 7, 7, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190201, 1, 1, 0, 0, 2001, 2026, 1, 7, 7, 'VMDP')
GO
-- PalFreigabe: pallet 2002 locked
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190202, 'VP-FG', 'Palette sperren', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190202, 1, 1, 1005, 'A-100', 'Schraube M6', 10, 'Stk', 10, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190202, 1, 0, 0, 'VMDP', 10, 10, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190202, 1, 1, 0, 0, 2002, 2026, 1, 10, 10, 'VMDP')
GO
-- PalBestandKorrektur: pallet 2003 (10 in stock) counted at 6 pieces
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190203, 'VP-BK', 'Palettenbestand Korrektur', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190203, 1, 1, 1005, 'A-100', 'Schraube M6', 6, 'Stk', 6, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190203, 1, 0, 0, 'VMDP', 6, 6, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190203, 1, 1, 0, 0, 2003, 2026, 1, 6, 6, 'VMDP')
GO
-- PalNachDruck: the label of pallet 2004 printed again
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190204, 'VP-ND', 'Paletten nachdrucken', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190204, 1, 1, 1000, 'A-100', 'Schraube M6', 10, 'Stk', 10, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190204, 1, 0, 0, 'VMDP', 10, 10, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190204, 1, 1, 0, 0, 2004, 2026, 1, 10, 10, 'VMDP')
GO
-- PalInPalBuilder: pallets 2005 and 2006 put into one new pallet
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190205, 'VP-PP', 'Palette in Palette', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190205, 1, 1, 1000, 'A-100', 'Schraube M6', 4, 'Stk', 4, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190205, 1, 0, 0, 'VMDP', 4, 4, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190205, 1, 1, 0, 0, 2005, 2026, 1, 4, 4, 'VMDP')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190205, 2, 2, 1000, 'A-100', 'Schraube M6', 6, 'Stk', 6, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190205, 2, 0, 0, 'VMDP', 6, 6, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190205, 2, 1, 0, 0, 2006, 2026, 1, 6, 6, 'VMDP')
GO
-- PalEtikettierung: 20 pieces of A-100 captured, then the handling unit (10 pieces a pallet)
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190206, 'VP-ET', 'Palettenetikettierung', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190206, 1, 1, 1, 'A-100', 'Schraube M6', 20, 'Stk', 20, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190206, 1, 0, 0, 'VMDP', 20, 20, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190206, 2, 2, 1000, 'A-100', 'Schraube M6', 1, 'Stk', 1, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190206, 2, 0, 0, 'VMDP', 1, 1, 0, 0, 0)
GO
UPDATE abaMdeBelegePositionen SET SollmengeHandelseinheitJePalette = 10, MitUebernameInArtikelstamm = 0 WHERE MachineID = 'VMDP' AND MdeBelID = 2612190206 AND MdeBelPosID = 2
GO
-- PalEtikettierungInventur: 12 pieces of A-100 counted onto one pallet, then its label (2 labels a pallet, taken into the article)
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190207, 'VP-EI', 'Palettenetikettierung Inventur', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190207, 1, 1, 1, 'A-100', 'Schraube M6', 12, 'Stk', 12, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190207, 1, 0, 0, 'VMDP', 12, 12, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190207, 2, 2, 1014, 'A-100', 'Schraube M6', 1, 'Stk', 1, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190207, 2, 0, 0, 'VMDP', 1, 1, 0, 0, 0)
GO
UPDATE abaMdeBelegePositionen SET SollmengeHandelseinheitJePalette = 12 WHERE MachineID = 'VMDP' AND MdeBelID = 2612190207
GO
UPDATE abaMdeBelegePositionen SET PalettenEtikettAnzahl = 2, MitUebernameInArtikelstamm = -1 WHERE MachineID = 'VMDP' AND MdeBelID = 2612190207 AND MdeBelPosID = 2
GO
-- PalInPalEinkauf: pallet 2007 picked (text line), then the picking closes it into a new pallet
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190208, 'VP-PE', 'Palette in Palette Einkauf', 'EVS', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190208, 1, 1, 1015, 'A-100', 'Schraube M6', 7, 'Stk', 7, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190208, 1, 0, 0, 'VMDP', 7, 7, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190208, 1, 1, 0, 0, 2007, 2026, 1, 7, 7, 'VMDP')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190208, 2, 2, 1007, 'A-100', 'Schraube M6', 0, 'Stk', 0, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190208, 2, 0, 0, 'VMDP', 0, 0, 0, 0, 0)
GO
-- PalInPalVerkauf: pallet 2008 picked for customer D10001, then the end of the packing unit puts it into a new pallet
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190209, 'VP-PV', 'Palette in Palette Verkauf', 'VVL', 'D10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190209, 1, 1, 1000, 'A-100', 'Schraube M6', 8, 'Stk', 8, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190209, 1, 0, 0, 'VMDP', 8, 8, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190209, 1, 1, 0, 0, 2008, 2026, 1, 8, 8, 'VMDP')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190209, 2, 2, 1002, 'A-100', 'Schraube M6', 0, 'Stk', 0, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190209, 2, 0, 0, 'VMDP', 0, 0, 0, 0, 0)
GO
-- PalInPalInventur: pallet 2009 counted, then the target place 12 closes it into a new pallet
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190210, 'VP-PI', 'Palette in Palette Inventur', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190210, 1, 1, 1, 'A-100', 'Schraube M6', 9, 'Stk', 9, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190210, 1, 0, 0, 'VMDP', 9, 9, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190210, 1, 1, 0, 0, 2009, 2026, 1, 9, 9, 'VMDP')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190210, 2, 2, 1009, 'A-100', 'Schraube M6', 0, 'Stk', 0, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190210, 2, 0, 0, 'VMDP', 0, 0, 0, 0, 0)
GO
UPDATE abaMdeBelegePositionen SET LagerPlatzID = 12, ZielLPKennung = 12 WHERE MachineID = 'VMDP' AND MdeBelID = 2612190210 AND MdeBelPosID = 2
GO
-- PalInPalOnlineKomm: pallet 2010 (all 10 pieces) picked, then the part-quantity line on picking place 21 packs it onto a new pallet
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190211, 'VP-PO', 'Palette in Palette Online', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190211, 1, 1, 1, 'A-100', 'Schraube M6', 10, 'Stk', 10, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190211, 1, 0, 0, 'VMDP', 10, 10, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190211, 1, 1, 0, 0, 2010, 2026, 1, 10, 10, 'VMDP')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190211, 2, 2, 1011, 'A-100', 'Schraube M6', 0, 'Stk', 0, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190211, 2, 0, 0, 'VMDP', 0, 0, 0, 0, 0)
GO
UPDATE abaMdeBelegePositionen SET LagerPlatzID = 21, ZielLPKennung = 21 WHERE MachineID = 'VMDP' AND MdeBelID = 2612190211 AND MdeBelPosID = 2
GO
-- SammelbelegOnlineKomm: a collective picking document with pallet 2011 and an empty line becomes one target document
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190212, 'VP-SB', 'Sammelbeleg Kommissionierung', 'LU', 'D10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190212, 1, 1, 1, 'A-100', 'Schraube M6', 10, 'Stk', 10, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190212, 1, 0, 0, 'VMDP', 10, 10, 0, 0, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190212, 1, 1, 0, 0, 2011, 2026, 1, 10, 10, 'VMDP')
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190212, 2, 2, 1, 'A-100', 'Schraube M6', 0, 'Stk', 0, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190212, 2, 0, 0, 'VMDP', 0, 0, 0, 0, 0)
GO
-- PpsRueckmeldung: 5 pieces of P-100 reported for FA 1001 onto a new pallet
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190213, 'VP-RM', 'PPS Rueckmeldung Palette', 'FM', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190213, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190213, 1, 0, 0, 'VMDP', 5, 5, 0, 0, 0)
GO
UPDATE abaMdeBelege SET FaBelID = 1001, ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDP' AND MdeBelID = 2612190213
GO
UPDATE abaMdeBelegePositionen SET Artikelnummer = 'P-100', LagerPlatzID = 2, HerkunftsLPKennung = 2, ZielLPKennung = 2 WHERE MachineID = 'VMDP' AND MdeBelID = 2612190213
GO
UPDATE abaMdeBelegePositionenReferenz SET ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDP' AND MdeBelID = 2612190213
GO
-- PpsGesamtRueckmeldung: 5 pieces of P-100 reported for FA 1001 as a whole
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDP', 1, 0, 2612190214, 'VP-GR', 'PPS Gesamtrueckmeldung', 'FM', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDP', 0, 2612190214, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190214, 1, 0, 0, 'VMDP', 5, 5, 0, 0, 0)
GO
UPDATE abaMdeBelege SET FaBelID = 1001, ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDP' AND MdeBelID = 2612190214
GO
UPDATE abaMdeBelegePositionen SET Artikelnummer = 'P-100', LagerPlatzID = 2, HerkunftsLPKennung = 2, ZielLPKennung = 2 WHERE MachineID = 'VMDP' AND MdeBelID = 2612190214
GO
UPDATE abaMdeBelegePositionenReferenz SET ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDP' AND MdeBelID = 2612190214
GO
