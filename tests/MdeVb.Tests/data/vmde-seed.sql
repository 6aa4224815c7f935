-- Seed for 015's MDE jobs (VMDE-01 … VMDE-12): customer D10001, supplier L10001, article A-100 with 20 pieces on
-- place 11 of the main store HL, the ERP document types the MDE document types post into, one MDE document type
-- per build engine (Command names the engine) and one captured MDE document of device VMDE for each. Loaded after
-- pps-fa-seed.sql (production order FA 1001).
-- Runs on every start of the host runner: each block first removes its rows.
DELETE FROM ELBELORKontokorrent WHERE Mandant = 1 AND Kto IN ('D10001', 'L10001')
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, IstGesperrt, Aktiv) VALUES ('D10001', 'D', 1, 'Baumarkt Huber', 310, 0, -1)
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse, IstGesperrt, Aktiv) VALUES ('L10001', 'K', 1, 'Schrauben Maier', 210, 0, -1)
GO
DELETE FROM ELBELORAdressen WHERE Mandant = 1 AND Adresse IN (210, 310)
GO
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1) VALUES (210, 1, 'Schrauben Maier AG')
GO
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1) VALUES (310, 1, 'Baumarkt Huber GmbH')
GO
DELETE FROM ELBELORArtikel WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Basismengeneinheit, DezimalstellenBasis, Verkaufsmengeneinheit, DezimalstellenVK, UmrechnungsfaktorVK, Lagermengeneinheit, DezimalstellenLager, UmrechnungsFaktorLME, Lagerfuehrung, Aktiv)
VALUES ('A-100', 1, 'Schraube M6', 'Schraube M6', 'Stk', 0, 'Stk', 0, 1, 'Stk', 0, 1, -1, -1)
GO
DELETE FROM ELBELORArtikelVarianten WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID, Hauptlieferant, Wiederbeschaffungszeit, LetzterEK, MittlererEK) VALUES ('A-100', 1, 0, 'L10001', 5, 0.12, 0.10)
GO
DELETE FROM ELBELORLagerorte WHERE Mandant = 1 AND Lagerkennung IN ('HL', 'KOM')
GO
INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung, IstSperrlager, IstWELager, IstHauptWELager, Aktiv) VALUES ('HL', 1, 'Hauptlager', 0, -1, -1, -1)
GO
INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung, IstSperrlager, IstWELager, IstHauptWELager, Aktiv) VALUES ('KOM', 1, 'Kommissionierlager', 0, 0, 0, -1)
GO
DELETE FROM ELBELORLagerplaetze WHERE Mandant = 1 AND PlatzID IN (10, 11, 12, 21)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (10, 1, 'HL', 0, 0, 0, 0, 'HL;0;0;0', 'Hauptlager', 0, 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (11, 1, 'HL', 1, 1, 1, 3, 'HL;1;1;1', 'Regal 1 Fach 1', 0, 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (12, 1, 'HL', 1, 1, 2, 3, 'HL;1;1;2', 'Regal 1 Fach 2', 0, 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Dimension1, Dimension2, Dimension3, Dimensionsebene, Kurzbezeichnung, Platzbezeichnung, IstGesperrt, IstGesperrtInventur) VALUES (21, 1, 'KOM', 1, 0, 0, 1, 'KOM;1;0;0', 'Kommissionierplatz 1', 0, 0)
GO
DELETE FROM ELBELORLagerplatzbestaende WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
INSERT INTO ELBELORLagerplatzbestaende (Mandant, BestandsID, PlatzID, Artikelnummer, AuspraegungID, Bestand) VALUES (1, 901, 11, 'A-100', 0, 20)
GO
DELETE FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart IN ('LU', 'EV', 'ZV')
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'LU', 'Umbuchung', 0)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'ZV', 'Zugang Korrektur', 1)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) VALUES (1, 'EV', 'Entnahme Korrektur', -1)
GO
DELETE FROM ELBELORVKBelegarten WHERE Kennzeichen IN ('VVB', 'VVL')
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, GGBerechnet, GGBerechnetWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe)
VALUES ('VVB', 'Auftragsbestätigung', 0, 1, -1, 1, 0, 0, 0, 0, 0, 0, 0),
       ('VVL', 'Lieferschein', 0, 1, 0, 0, -1, 1, 0, 0, -1, -1, 0)
GO
-- the shipping release posts a purchase-side shipping document (type EVS, pallets on)
DELETE FROM ELBELOREKBelegarten WHERE Kennzeichen = 'EVS'
GO
INSERT INTO ELBELOREKBelegarten (Kennzeichen, Bezeichnung, Projekt, GG, GGBestellt, GGBestelltWirkung, GGGeliefert, GGGeliefertWirkung, Lagerbuchung, LagerbuchungWirkung, FibuUebergabe)
VALUES ('EVS', 'Versandbeleg', 0, 0, 0, 0, 0, 0, 0, 0, 0)
GO
UPDATE ELBELOREKBelegarten SET USER_MitPaletten = -1 WHERE Kennzeichen = 'EVS'
GO
UPDATE ELBELORVKBelegarten SET USER_MdeBelegFreigabeMengeModus = 0 WHERE Kennzeichen IN ('VVB', 'VVL')
GO
-- removal method 0 (the one the MDE release of outgoing documents accepts)
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft = 59002
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 59002, 0, '*', '0', 0)
GO
-- production variant (property 250203919), read by the pallet picking manager
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft = 250203919
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 250203919, 0, '*', 'PPS', 0)
GO
DELETE FROM ELBELORMandantenPerioden WHERE Mandant = 1 AND PeriodeGesamt = 2026012
GO
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende, Gesperrt) VALUES (1, 2026012, 2026, 12, '2026-12-01', '2026-12-31', 0)
GO
-- sales order 5501 (BelID 501) of customer D10001: 8 pieces of A-100
DELETE FROM ELBELORVKVorgaenge WHERE Mandant = 1 AND VorID = 51
GO
INSERT INTO ELBELORVKVorgaenge (Mandant, VorID, Matchcode, Empfaenger, GGErfuellt) VALUES (1, 51, 'Huber Schrauben', 'D10001', 0)
GO
DELETE FROM ELBELORVKVorgaengePositionen WHERE Mandant = 1 AND VorID = 51
GO
INSERT INTO ELBELORVKVorgaengePositionen (Mandant, VorID, VorPosID, GGErfuellt, PosType, Artikelnummer, AuspraegungID, GGBestellt, GGGeliefert) VALUES (1, 51, 511, 0, 1, 'A-100', 0, 8, 0)
GO
DELETE FROM ELBELORVKBelege WHERE Mandant = 1 AND BelID = 501
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, VorID, Bearbeiter, Liefertermin, WKz, SaveStatus, Interessent, Kommissionierungsfreigabe)
VALUES (1, 501, 'VVB', 5501, '2026-12-18', 2026, 2026012, 'D10001', 51, 'sa', '2026-12-22', 'EUR', 2, 0, -1)
GO
DELETE FROM ELBELORVKBelegeVorgaenge WHERE Mandant = 1 AND BelID = 501
GO
INSERT INTO ELBELORVKBelegeVorgaenge (Mandant, BelID, VorID) VALUES (1, 501, 51)
GO
DELETE FROM ELBELORVKBelegePositionen WHERE Mandant = 1 AND BelID = 501
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, AuspraegungID, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis)
VALUES (1, 501, 5011, 511, '1', 1, 'A-100', 0, 'Schraube M6', 'Stk', 8, 8, 0.5, 4)
GO
-- one MDE document type per build engine
DELETE FROM abaMdeBelegarten WHERE Kennzeichen LIKE 'V-%'
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-LS', 'Lieferschein', -1, 0, -1, 1, 'VVL', -1, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildAbfBelege')
GO
-- the captured MDE documents of device VMDE
DELETE FROM abaMdeBelege WHERE MachineID = 'VMDE'
GO
DELETE FROM abaMdeBelegePositionen WHERE MachineID = 'VMDE'
GO
DELETE FROM abaMdeBelegePositionenReferenz WHERE MachineID = 'VMDE'
GO
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190003, 'V-LS', 'Lieferschein', 'VVL', 'D10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, Status)
VALUES (1, 'VMDE', 0, 2612190003, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190003, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- one MDE document type per build engine (Command names the engine) and one captured document of device VMDE for each:
-- 2612190011 MdeBuildAbf … 2612190024 MdeBuildPalInPal; the PPS ones (19-23) refer to production order FA 1001 of pps-fa-seed.sql
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-AB', 'Verkauf Abf', -1, 0, -1, 2, 'VVL', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildAbf')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-TR', 'Belegtransform', -1, 0, -1, 3, 'VVL', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildAbfBelegTransform;ZielBelegKennzeichen:=VVL')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVersandVK, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-VS', 'Versand VK', -1, 0, -1, 5, 'EVS', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildVersandVk')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstKommissionierung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-KO', 'Kommissionierung', -1, 0, -1, 6, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildKomm')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-LU', 'Umlagerung', -1, 0, -1, 7, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildLager')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-BK', 'Bestandskorrektur', -1, 0, -1, 8, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.BestandKorrektur')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstInventur, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-IN', 'Inventur', -1, 0, -1, 9, '', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildInventur')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-PP', 'PPS Rueckmeldung', -1, 0, -1, 10, 'FM', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildPps')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-PK', 'PPS Korrektur', -1, 0, -1, 11, '', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildPpsKorrektur')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-PL', 'PPS Lagerplatz', -1, 0, -1, 12, '', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildPpsLagerplatzFestlegen')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstPPS, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-MV', 'Materialverbrauch', -1, 0, -1, 13, '', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MbeBuildMaterialverbrauch')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstZeitErfassung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-ZE', 'Zeiterfassung', -1, 0, -1, 14, '', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeZeitErfassung')
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung, Command)
VALUES ('V-PI', 'Palette in Palette', -1, 0, -1, 15, 'LU', 0, 'type:=belnetor.OfficeLine.Wawi.MDE, belnetor.OfficeLine.Wawi.MDE.MdeBuildPalInPal')
GO
-- MdeBuildAbf
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190011, 'V-AB', 'Verkauf Abf', 'VVL', 'D10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190011, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190011, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeBuildAbfBelegTransform
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190012, 'V-TR', 'Belegtransform', 'VVL', 'D10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
UPDATE abaMdeBelege SET ReferenzBelID = 501 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190012
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190012, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190012, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeBuildVersandVk
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190014, 'V-VS', 'Versand VK', 'EVS', 'L10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190014, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190014, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeBuildKomm
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190015, 'V-KO', 'Kommissionierung', 'LU', 'D10001', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190015, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190015, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeBuildLager
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190016, 'V-LU', 'Umlagerung', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190016, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190016, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- BestandKorrektur
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190017, 'V-BK', 'Bestandskorrektur', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190017, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190017, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeBuildInventur
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190018, 'V-IN', 'Inventur', '', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190018, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190018, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeBuildPps
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190019, 'V-PP', 'PPS Rueckmeldung', '', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190019, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190019, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeBuildPpsKorrektur
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190020, 'V-PK', 'PPS Korrektur', '', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190020, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190020, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeBuildPpsLagerplatzFestlegen
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190021, 'V-PL', 'PPS Lagerplatz', '', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190021, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190021, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MbeBuildMaterialverbrauch
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190022, 'V-MV', 'Materialverbrauch', '', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190022, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190022, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeZeitErfassung
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190023, 'V-ZE', 'Zeiterfassung', '', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190023, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190023, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
-- MdeBuildPalInPal
INSERT INTO abaMdeBelege (MachineID, Mandant, SessionID, MdeBelID, MdeBelegkennzeichen, MdeBelegart, Belegkennzeichen, Empfaenger, Belegdatum, MdeErfasser, Status, IstSollBeleg, IstVerarbeitet, IstBearbeitet, IstSammelbeleg, Belegjahr)
VALUES ('VMDE', 1, 0, 2612190024, 'V-PI', 'Palette in Palette', 'LU', '', '2026-12-19', 'sa', 0, 0, 0, 0, 0, 2026)
GO
INSERT INTO abaMdeBelegePositionen (Mandant, MachineID, SessionID, MdeBelID, MdeBelPosID, PosIndex, PosType, Artikelnummer, Bezeichnung1, Menge, Mengeneinheit, MengeBasis, MengeVerarbeitet, LagerPlatzID, HerkunftsLPKennung, ZielLPKennung, Status)
VALUES (1, 'VMDE', 0, 2612190024, 1, 1, 1, 'A-100', 'Schraube M6', 5, 'Stk', 5, 0, 11, 11, 12, 0)
GO
INSERT INTO abaMdeBelegePositionenReferenz (Mandant, SessionID, MdeBelID, MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID, MachineID, Menge, MengeBasis, MengeVerarbeitet, ReferenzBelID, IstVerarbeitet)
VALUES (1, 0, 2612190024, 1, 0, 0, 'VMDE', 5, 5, 0, 0, 0)
GO
UPDATE abaMdeBelege SET FaBelID = 1001, ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190019
GO
UPDATE abaMdeBelegePositionen SET Artikelnummer = 'P-100', LagerPlatzID = 2, HerkunftsLPKennung = 2, ZielLPKennung = 2 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190019
GO
UPDATE abaMdeBelegePositionenReferenz SET ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190019
GO
UPDATE abaMdeBelege SET FaBelID = 1001, ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190020
GO
UPDATE abaMdeBelegePositionen SET Artikelnummer = 'P-100', LagerPlatzID = 2, HerkunftsLPKennung = 2, ZielLPKennung = 2 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190020
GO
UPDATE abaMdeBelegePositionenReferenz SET ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190020
GO
UPDATE abaMdeBelege SET FaBelID = 1001, ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190021
GO
UPDATE abaMdeBelegePositionen SET Artikelnummer = 'P-100', LagerPlatzID = 2, HerkunftsLPKennung = 2, ZielLPKennung = 2 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190021
GO
UPDATE abaMdeBelegePositionenReferenz SET ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190021
GO
UPDATE abaMdeBelege SET FaBelID = 1001, ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190022
GO
UPDATE abaMdeBelegePositionen SET Artikelnummer = 'M-200', LagerPlatzID = 1, HerkunftsLPKennung = 1, ZielLPKennung = 1 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190022
GO
UPDATE abaMdeBelegePositionenReferenz SET ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190022
GO
UPDATE abaMdeBelege SET FaBelID = 1001, ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190023
GO
UPDATE abaMdeBelegePositionen SET Artikelnummer = 'P-100', LagerPlatzID = 2, HerkunftsLPKennung = 2, ZielLPKennung = 2 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190023
GO
UPDATE abaMdeBelegePositionenReferenz SET ReferenzBelID = 1001, ReferenzTyp = 'FA' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190023
GO
UPDATE abaMdeBelegarten SET IstPpsRueckmeldung = -1 WHERE Kennzeichen IN ('V-PP', 'V-PK', 'V-MV')
GO
-- feedback types by code (FM completion, MA material), as 019's pallet behaviour reads them (it refuses the old numbers)
UPDATE abaMdeBelege SET Belegkennzeichen = 'FM' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190019
GO
UPDATE abaMdeBelege SET Belegkennzeichen = 'MA' WHERE MachineID = 'VMDE' AND MdeBelID IN (2612190020, 2612190021, 2612190022)
GO
UPDATE abaMdeBelege SET Empfaenger = '1001/2002' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190023
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstVKBeleg, IstSollBeleg, Aktiv, Anzeigeindex, StandardBelegartKennzeichen, Bestandswirkung)
VALUES ('V-SO', 'Lieferschein Soll', -1, -1, -1, 20, 'VVL', 0)
GO
-- count list 3 of 2026, the one the inventory MDE document (2612190018) names as its recipient
DELETE FROM KHKIVBelege WHERE Mandant = 1 AND ZaehllisteID = 3
GO
INSERT INTO KHKIVBelege (Mandant, Jahr, ZaehllisteID, Zaehlliste, Zaehldatum, IstVerbucht) VALUES (1, 2026, 3, 'Inventur Halle 1', '2026-12-19', 0)
GO
UPDATE abaMdeBelege SET Empfaenger = '3' WHERE MachineID = 'VMDE' AND MdeBelID = 2612190018
GO
-- VMDE-08 (PPS release engines on FA 1001): the finished article P-100 keeps itself as a split line (the MDE
-- completion report books only onto the split line of its own article); the correction counts 4 of the 10 M-200 on
-- pallet 1901 (6 consumed); the storage-place document sets place 1 as withdrawal place of material position 2001
DELETE FROM ELBELORPpsArtikelSplit WHERE Mandant = 1 AND ArtikelnummerQuelle = 'P-100' AND ArtikelnummerSplit = 'P-100'
GO
INSERT INTO ELBELORPpsArtikelSplit (ArtikelnummerQuelle, Mandant, AuspraegungIDQuelle, SplitIndex, ArtikelnummerSplit, AuspraegungIDSplit) VALUES ('P-100', 1, 0, 3, 'P-100', 0)
GO
DELETE FROM abaPaletten WHERE Mandant = 1 AND Versandeinheit = 1901
GO
DELETE FROM abaPalettenPos WHERE Mandant = 1 AND Versandeinheit = 1901
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht, BewegungsId, Herstellungsdatum)
VALUES (1, 1901, 2026, 1901, -1, 1, 3, -1, 0, 1, '2026-12-18 10:00:00')
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, MengeBasisEinheit, Mengeneinheit)
VALUES (1, 1901, 2026, 1, 'M-200', 0, 'Material', 10, 0, 10, 'Stk', 'Stk')
GO
UPDATE abaMdeBelegePositionen SET Artikelnummer = 'M-200', Bezeichnung1 = 'Material', Menge = 4, MengeBasis = 4, LagerPlatzID = 1, HerkunftsLPKennung = 1, ZielLPKennung = 1 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190020
GO
UPDATE abaMdeBelegePositionenReferenz SET Menge = 4, MengeBasis = 4 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190020
GO
DELETE FROM abaMdeBelegePositionenReferenzPal WHERE MachineID = 'VMDE'
GO
INSERT INTO abaMdeBelegePositionenReferenzPal (Mandant, SessionID, MdeBelID, MdeBelPosID, MdeBelPosPalID, ReferenzBelPosID, ReferenzBelPosStID, Versandeinheit, Belegjahr, StID, Menge, MengeBasis, MachineID)
VALUES (1, 0, 2612190020, 1, 1, 0, 0, 1901, 2026, 1, 4, 4, 'VMDE')
GO
UPDATE abaMdeBelegarten SET PpsLagerplatzFestlegen = -1 WHERE Kennzeichen = 'V-PL'
GO
UPDATE abaMdeBelegePositionen SET Artikelnummer = 'M-200', Bezeichnung1 = 'Material', LagerPlatzID = 1, HerkunftsLPKennung = 1, ZielLPKennung = 1 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190021
GO
UPDATE abaMdeBelegePositionenReferenz SET ReferenzBelPosID = 2001 WHERE MachineID = 'VMDE' AND MdeBelID = 2612190021
GO
