-- Company 1 for the RENROZO batch and serial-number jobs (024, 025, 027).
-- Production variant (property 250203919): orders in ELBELORPpsFaBelege.
INSERT INTO ELBELORMandanten (Eigenschaft, Jahr, Mandant, Bezeichnung, Wert, PartnerId) VALUES (250203919, 0, 1, 'Variante Produktion', 'Bauknecht PPS', '*')
GO
-- Articles: K-100 running batch number with prefix K, best before 14 days on the next Friday; W-200 special rule line/year/day/time;
-- P-300 placeholder rule {YY}{MM}-{Zaehler}; M-10 raw material; S-400 serial numbers, running, best before 30 days.
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Kostenstelle, Kostentraeger, Chargenpflicht, USER_ChargennummerRegel, USER_ChargennummerPraefix, USER_MHD, USER_MHDME, USER_MHDaufWochentag)
VALUES ('K-100', 1, 'Bergkäse 500 g', 'BERGKAESE', 'KST-PROD', 'KT-KAESE', 2, 3, 'K', 14, 'd', 5)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Chargenpflicht, USER_ChargennummerRegel, USER_ChargenSonderregel, USER_MHD, USER_MHDME)
VALUES ('W-200', 1, 'Wurst 200 g', 'WURST', 2, 5, 'Chargennummer (Linie, Jahr, lfd. Tag, Uhrzeit)', 3, 'w')
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Chargenpflicht, USER_ChargennummerRegel, USER_ChargenSonderregel, USER_MHD, USER_MHDME, USER_MHDaufTagImMonat)
VALUES ('P-300', 1, 'Pastete', 'PASTETE', 2, 2, '{YY}{MM}-{Zaehler}', 2, 'm', 15)
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, Chargenpflicht, USER_ChargeSofortFreigeben, USER_MHD, USER_MHDME)
VALUES ('M-10', 1, 'Rohmilch', 'ROHMILCH', 2, 0, 5, 'd')
GO
INSERT INTO ELBELORArtikel (Artikelnummer, Mandant, Bezeichnung1, Matchcode, USER_SeriennummerRegel, USER_SeriennummerPraefix, USER_SeriennummerMHD, USER_SeriennummerMHDME)
VALUES ('S-400', 1, 'Räucherofen', 'OFEN', 3, 'SN', 30, 'd')
GO
INSERT INTO ELBELORArtikelVarianten (Artikelnummer, Mandant, AuspraegungID) VALUES ('K-100', 1, 0)
GO
-- Shift change plan 1 (tolerance 10 minutes): every day 06:00 early shift (1), 14:00 late shift (2), 22:00 night shift (3).
INSERT INTO abaSchichtwechsel (SchichtwechselID, Mandant, MitGesamtfertigmeldung, Toleranz, Matchcode, GueltigVon, GueltigBis) VALUES (1, 1, -1, 10, 'DREISCHICHT', '2026-01-01', NULL)
GO
INSERT INTO abaSchichtwechselRhythmus (SchichtwechselID, Mandant, Wochentag, Uhrzeit, Schichtnummer, SchichtArt) VALUES (1, 1, -1, '1900-01-01 06:00:00', 1, 1)
GO
INSERT INTO abaSchichtwechselRhythmus (SchichtwechselID, Mandant, Wochentag, Uhrzeit, Schichtnummer, SchichtArt) VALUES (1, 1, -1, '1900-01-01 14:00:00', 2, 1)
GO
INSERT INTO abaSchichtwechselRhythmus (SchichtwechselID, Mandant, Wochentag, Uhrzeit, Schichtnummer, SchichtArt) VALUES (1, 1, -1, '1900-01-01 22:00:00', 3, 1)
GO
-- Shifts already run: early shift 17.12. and late shift 17.12.
INSERT INTO abaProduktionSchichten (Mandant, SchichtID, Schichtnummer, SchichtArt, Beginn, Bearbeiter) VALUES (1, 1, 1, 1, '2026-12-17 06:00:00', 'sa')
GO
INSERT INTO abaProduktionSchichten (Mandant, SchichtID, Schichtnummer, SchichtArt, Beginn, Bearbeiter) VALUES (1, 2, 2, 1, '2026-12-17 14:00:00', 'sa')
GO
-- Pallets of the late shift for orders 5001 and 5002.
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, ProdAuftragNr, SchichtID) VALUES (1, 900001, 2026, 5001, 2)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, ProdAuftragNr, SchichtID) VALUES (1, 900002, 2026, 5002, 2)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, ProdAuftragNr, SchichtID) VALUES (1, 900003, 2026, 5001, 2)
GO
-- Production order 5001: K-100 from raw milk M-10, on machine 07.
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Artikelnummer, Sollmenge, Sollstarttermin, Iststarttermin) VALUES (5001, 1, 'K-100', 30, '2026-12-17 06:30:00', '2026-12-17 07:00:00')
GO
-- Feedback of order 5001: material M-10 batch M1 50 l and batch M2 10 l, output K-100 batch C1 20 and batch C2 10.
INSERT INTO ELBELORPpsRueckmeldungen (Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (1, 'M-10', 0, 5001, 2, 2, 60, '2026-12-17 07:00:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) VALUES (1, 1, 'M1', 50)
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) VALUES (1, 1, 'M2', 10)
GO
INSERT INTO ELBELORPpsRueckmeldungen (Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (1, 'K-100', 0, 5001, 1, 6, 30, '2026-12-17 12:00:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) VALUES (1, 2, 'C1', 20)
GO
INSERT INTO ELBELORPpsRueckmeldungenChargen (Mandant, RueckmeldungID, Charge, Menge) VALUES (1, 2, 'C2', 10)
GO
-- Order 5002: S-400 serial numbers SN100001/SN100002 built from smoker parts S-400 SN-ALT (serial material).
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Artikelnummer, Sollmenge) VALUES (5002, 1, 'S-400', 2)
GO
INSERT INTO ELBELORPpsRueckmeldungen (Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (1, 'S-400', 0, 5002, 2, 2, 1, '2026-12-17 08:00:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenSerienNr (Mandant, RueckmeldungID, Seriennummer) VALUES (1, 3, 'SN-ALT')
GO
INSERT INTO ELBELORPpsRueckmeldungen (Mandant, Artikelnummer, AuspraegungID, BelID, BelPosID, Typ, Menge, DatumZeitStart) VALUES (1, 'S-400', 0, 5002, 1, 6, 2, '2026-12-17 09:00:00')
GO
INSERT INTO ELBELORPpsRueckmeldungenSerienNr (Mandant, RueckmeldungID, Seriennummer) VALUES (1, 4, 'SN100001')
GO
INSERT INTO ELBELORPpsRueckmeldungenSerienNr (Mandant, RueckmeldungID, Seriennummer) VALUES (1, 4, 'SN100002')
GO
-- Lock reasons (group type 1250203802) and special releases (1250203803).
INSERT INTO ELBELORGruppen (Typ, Gruppe, Mandant, Bezeichnung) VALUES (1250203802, '3', 1, 'Keimbelastung')
GO
INSERT INTO ELBELORGruppen (Typ, Gruppe, Mandant, Bezeichnung) VALUES (1250203803, '1', 1, 'Freigabe QS-Leitung')
GO
-- Batches and serial numbers on hand.
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus, USER_ErstelltDatum) VALUES (1, 'M-10', 0, 'M1', '2026-12-22', 0, '2026-12-17 05:00:00')
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus, USER_ErstelltDatum) VALUES (1, 'M-10', 0, 'M2', '2026-12-22', 0, '2026-12-17 05:00:00')
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus, USER_ErstelltDatum) VALUES (1, 'K-100', 0, 'C1', '2026-12-31', 0, '2026-12-17 12:00:00')
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, abaFreigabeStatus, USER_ErstelltDatum) VALUES (1, 'K-100', 0, 'C2', '2026-12-31', 0, '2026-12-17 12:00:00')
GO
INSERT INTO abaSeriennummern (Mandant, Artikelnummer, AuspraegungId, Seriennummer, Verfallsdatum, abaFreigabeStatus) VALUES (1, 'S-400', 0, 'SN100001', '2027-01-16', 0)
GO
-- Label print queue: one batch label still to print, one printed.
INSERT INTO abaDruckChargenSerienNr (Mandant, Artikelnummer, AuspraegungID, ChargeSerienNr, Kennzeichen, Drucker, Bericht, AnzahlEtiketten, DruckMitVorschau, IstGedruckt)
VALUES (1, 'K-100', 0, 'C1', 'C', 'Etikett-01', 'Chargenetikett', 2, 0, 0)
GO
INSERT INTO abaDruckChargenSerienNr (Mandant, Artikelnummer, AuspraegungID, ChargeSerienNr, Kennzeichen, Drucker, Bericht, AnzahlEtiketten, DruckMitVorschau, IstGedruckt)
VALUES (1, 'S-400', 0, 'SN100001', 'S', 'Etikett-01', 'Seriennummernetikett', 1, 0, -1)
GO
-- Analysis characteristics pH (numeric, 1 decimal) and fat content; K-100 is checked for both (targets 5.2 ± 0.2 and 45 %).
INSERT INTO abaAnalysenMerkmale (Mandant, MerkmalID, Bezeichnung, MerkmalGruppe, Testmethode, Aktiv, Nks, Type) VALUES (1, 1, 'pH-Wert', 1, 'Elektrode', -1, 1, 7)
GO
INSERT INTO abaAnalysenMerkmale (Mandant, MerkmalID, Bezeichnung, MerkmalGruppe, Testmethode, Aktiv, Nks, Type) VALUES (1, 2, 'Fett i. Tr.', 1, 'Gerber', -1, 0, 7)
GO
INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, AuspraegungID, MerkmalID, Testmethode, SollwertNum, ToleranzAbsolutMinNum, ToleranzAbsolutMaxNum, Aktiv, MitBelegdruck)
VALUES (1, 'K-100', 0, 1, 'Elektrode', 5.2, 5.0, 5.4, -1, 0)
GO
INSERT INTO abaArtikelAnalysenMerkmale (Mandant, Artikelnummer, AuspraegungID, MerkmalID, Testmethode, SollwertNum, Aktiv, MitBelegdruck)
VALUES (1, 'K-100', 0, 2, 'Gerber', 45, -1, 0)
GO
