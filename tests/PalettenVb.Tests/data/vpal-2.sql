-- VPAL-06..11 (019): company prefix for SSCC-96, load carriers PB-EURO (pallet) and PB-ZWL (layer separator),
-- sales document 2001 (delivery note 2001 of D20000, article PB-100) with its document load carriers.
INSERT INTO KHKMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250203946, 0, '*', '4012345')
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Basismengeneinheit, Chargenpflicht) VALUES (1, 'PB-100', 'EMMENTALER', 'Emmentaler 1 kg', 'Stk', 0), (1, 'PB-LT-EURO', 'EURO', 'Europalette', 'Stk', 0)
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID) VALUES (1, 'PB-100', 0), (1, 'PB-LT-EURO', 0)
GO
INSERT INTO abaLadungstraeger (Mandant, Ladungstraeger, Bezeichnung, Matchcode, Laenge, Breite, Hoehe, Gewicht, Lademeter, Artikelnummer, Aktiv, Typ, IstMDE) VALUES (1, 'PB-EURO', 'Europalette', 'EURO', 1200, 800, 144, 25, 0.4, 'PB-LT-EURO', -1, 0, 0), (1, 'PB-ZWL', 'Zwischenlage', 'ZWL', 1200, 800, 2, 0.5, 0, '', -1, 1, 0)
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz) VALUES (1, 2001, 'VLS', 2001, '2026-12-18', 2026, 2026012, 'D20000', 'EUR')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis) VALUES (1, 2001, 2101, 1, 0, 'PB-100', 'Emmentaler 1 kg', 'Stk', 60, 60, 0, 0)
GO
INSERT INTO abaVKLadungstraeger (Mandant, BelId, Ladungstraeger, Verursacher, Anzahl, Artikelnummer, Typ, AnzahlFaktor, Berechnungsart) VALUES (1, 2001, 'PB-EURO', 1, 3, 'PB-LT-EURO', 0, 1, 0), (1, 2001, 'PB-EURO', 2, 2, 'PB-LT-EURO', 0, 1, 0)
GO
INSERT INTO ELBELORVKBelegarten (Kennzeichen) SELECT 'VLS' WHERE NOT EXISTS (SELECT 1 FROM ELBELORVKBelegarten WHERE Kennzeichen = 'VLS')
GO
UPDATE ELBELORVKBelegarten SET USER_MitLadungstraegerAuto = -1 WHERE Kennzeichen = 'VLS'
GO
INSERT INTO abaVKPaletten (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, PalID, IstFreigegeben, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 2001, 2101, 0, 340123450000002018, 2026, 2001, -1, 0, 1, 3, -1, 0)
GO
INSERT INTO abaVKPalettenPos (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, StuecklistenTyp) VALUES (1, 2001, 2101, 0, 340123450000002018, 2026, 1, 'PB-100', 0, 'Emmentaler 1 kg', 60, 0, 60, 0)
GO
INSERT INTO abaVKPalettenLadungstraeger (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, BelegJahr, Ladungstraeger, Typ, Bezeichnung, Gewicht, Artikelnummer, Anzahl, AnzahlFaktor, Berechnungsart) VALUES (1, 2001, 2101, 0, 340123450000002018, 2026, 'PB-EURO', 0, 'Europalette', 25, 'PB-LT-EURO', 1, 1, 0), (1, 2001, 2101, 0, 340123450000002018, 2026, 'PB-ZWL', 1, 'Zwischenlage', 0.5, '', 2, 1, 0)
GO
-- label configuration of PB-100: article carrier PB-EURO, account D20000 with its own label, printer and separator
-- PB-ZWL every 2 layers; the '*' row for all other accounts
INSERT INTO abaArtikelLadungstraeger (Mandant, AuspraegungID, Typ, Artikelnummer, Ladungstraeger, AnzahlFaktor, Berechnungsart) VALUES (1, 0, 0, 'PB-100', 'PB-EURO', 1, 0)
GO
INSERT INTO abaPalEtikettenConfig (Mandant, Artikelnummer, AuspraegungID, Kto, PalettenetikettName, PalettenetikettDrucker, PalettenetikettAnzahl, EANPalette, StckLage, Lagen) VALUES (1, 'PB-100', 0, '*', 'PAL_STD', 'ZEBRA1', 1, '4012345000016', NULL, NULL), (1, 'PB-100', 0, 'D20000', 'PAL_D20000', 'ZEBRA2', 2, '4012345000023', 12, 5)
GO
INSERT INTO abaPalEtikettenConfigLadungstraeger (Mandant, Kto, Artikelnummer, AuspraegungID, Ladungstraeger, Typ, Anzahl, AnzahlFaktor, Berechnungsart) VALUES (1, 'D20000', 'PB-100', 0, 'PB-ZWL', 1, 1, 2, 1)
GO
UPDATE ELBELORVKBelegarten SET USER_PalettenExport = -1, USER_TransporteinheitenExport = -1 WHERE Kennzeichen = 'VLS'
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, Herstellungsdatum, IstFreigegeben, ProdAuftragNr, IstInBestand, LagerplatzID, IstGeloescht) VALUES (1, 340123450000002018, 2026, 2001, '2026-12-15', -1, 2501, 0, 1, 0)
GO
INSERT INTO abaVKPalettenPosChargen (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 2001, 2101, 0, 340123450000002018, 2026, 1, 'PB-CH-2001', 60)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, USER_ErstelltDatum) VALUES (1, 'PB-100', 0, 'PB-CH-2001', '2027-03-15', '2026-12-15')
GO
INSERT INTO ELBELORAdressen (Adresse, Mandant, Name1) VALUES (2001, 1, 'Käserei Beispiel')
GO
INSERT INTO ELBELORKontokorrent (Kto, KtoArt, Mandant, Matchcode, Adresse) VALUES ('D20000', 'D', 1, 'KAESEREI', 2001)
GO
INSERT INTO ELBELORAnsprechpartner (Nummer, Mandant, Adresse, Nachname, EMail, Ansprechpartner) VALUES (2001, 1, 2001, 'Lager', 'lager@kaeserei.test', 'Palettenexport')
GO
INSERT INTO KHKMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250203706, 0, '*', 'Palettenexport'), (1, 250203709, 0, '*', 'Absender:=versand@firma.test;Betreff:=Paletten;Nachrichtentext:=Palettendaten anbei')
GO
-- mail of the export: general SMTP settings (server 127.0.0.1:2526, an SMTP sink in the tests) and the export's account setting
INSERT INTO USysSetup (Tree, Token, Property, [Value]) VALUES ('Admin', 'MailSettings', 'Versand', '1'), ('Admin', 'MailSettings', 'Server', '127.0.0.1'), ('Admin', 'MailSettings', 'Port', '2526')
GO
INSERT INTO KHKMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250203710, 0, '*', 'SMTPServer:=127.0.0.1;ServerPort:=2526;POP3Authentication:=0')
GO
INSERT INTO ELBELORLagerorte (Lagerkennung, Mandant, Bezeichnung, Aktiv, USER_ExportMitChargen, USER_ExportDateiname, USER_ExportEMailEmpfaenger, USER_ExportMengeMitNks) VALUES ('PBL', 1, 'Außenlager PB', -1, -1, 'pal-export/te_$&$_$Belegart$.txt', 'lager-pbl@firma.test', 0)
GO
INSERT INTO ELBELORLagerplaetze (PlatzID, Mandant, Lagerkennung, Kurzbezeichnung, Platzbezeichnung) VALUES (2001, 1, 'PBL', 'PBL-01', 'PBL Platz 1'), (2002, 1, 'PBL', 'PBL-02', 'PBL Platz 2')
GO
INSERT INTO abaTransporteinheiten (Mandant, Transporteinheit, GeschlossenDatum, ZielLagerplatzID, ErstelltDatum) VALUES (1, 'PB-TE-2001', '2026-12-17 10:00', 2001, '2026-12-17 08:00')
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, Herstellungsdatum, IstFreigegeben, ProdAuftragNr, Transporteinheit, IstInBestand, LagerplatzID, Aktiv, IstGeloescht) VALUES (1, 340123450000002025, 2026, 2002, '2026-12-16', -1, 2502, 'PB-TE-2001', -1, 2001, -1, 0)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, StuecklistenTyp, AuspraegungID, Bezeichnung1, Menge, Artikelnummer, MengeArt, MengeBasis) VALUES (1, 340123450000002025, 2026, 1, 0, 0, 'Emmentaler 1 kg', 48, 'PB-100', 0, 48)
GO
INSERT INTO abaPalettenPosChargen (Mandant, Versandeinheit, Belegjahr, StID, Charge, Menge) VALUES (1, 340123450000002025, 2026, 1, 'PB-CH-2002', 48)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Verfallsdatum, USER_ErstelltDatum) VALUES (1, 'PB-100', 0, 'PB-CH-2002', '2027-03-16', '2026-12-16')
GO
-- delivery note 2002 of D20000: stock line 2201 picked from place 2001 with pallet 340123450000002025 (transport unit PB-TE-2001)
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz) VALUES (1, 2002, 'VLS', 2002, '2026-12-18', 2026, 2026012, 'D20000', 'EUR')
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis) VALUES (1, 2002, 2201, 1, 1, 'PB-100', 'Emmentaler 1 kg', 'Stk', 48, 48, 0, 0)
GO
INSERT INTO ELBELORVKBelegePositionenLager (Mandant, BelPosID, PlatzID, Menge, MengeBasis) VALUES (1, 2201, 2001, 48, 48)
GO
INSERT INTO abaVKPaletten (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, PalID, IstFreigegeben, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 2002, 2201, 0, 340123450000002025, 2026, 2002, -1, 0, 2001, 3, -1, 0)
GO
INSERT INTO abaVKPalettenPos (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, StuecklistenTyp) VALUES (1, 2002, 2201, 0, 340123450000002025, 2026, 1, 'PB-100', 0, 'Emmentaler 1 kg', 48, 0, 48, 0)
GO
-- finished-goods booking without PPS: pallet production order 2501 books internal production order 2601 (120 pieces of
-- PB-100 from 1.2 kg PB-MILCH each); pallet 340123450000002032 of order 2501 (60 pieces) for place 2001
UPDATE ELBELORArtikel SET Lagerfuehrung = -1 WHERE Mandant = 1 AND Artikelnummer = 'PB-100'
GO
UPDATE ELBELORArtikelVarianten SET MittlererEK = 4.5 WHERE Mandant = 1 AND Artikelnummer = 'PB-100'
GO
INSERT INTO ELBELORArtikel (Mandant, Artikelnummer, Matchcode, Bezeichnung1, Basismengeneinheit, Chargenpflicht, Lagerfuehrung) VALUES (1, 'PB-MILCH', 'MILCH', 'Rohmilch', 'kg', 0, -1)
GO
INSERT INTO ELBELORArtikelVarianten (Mandant, Artikelnummer, AuspraegungID, MittlererEK) VALUES (1, 'PB-MILCH', 0, 0.4)
GO
INSERT INTO KHKIFAuftraege (Mandant, BelID, Artikelnummer, AuspraegungID, Bezeichnung1, MengeBasis, MengeBasisEinheit) VALUES (1, 2601, 'PB-100', 0, 'Emmentaler 1 kg', 120, 'Stk')
GO
INSERT INTO KHKIFAuftraegeStuecklisten (Mandant, BelID, Sortierung, Artikelnummer, AuspraegungID, MengeFaktor, MengeBasis, MengeBasisEinheit) VALUES (1, 2601, 1, 'PB-MILCH', 0, 1.2, 144, 'kg')
GO
INSERT INTO abaPalettenFertigungsAuftraege (Mandant, BelID, IFBelID, Istmenge) VALUES (1, 2501, 2601, 0)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, Herstellungsdatum, IstFreigegeben, ProdAuftragNr, IstInBestand, LagerplatzID, Aktiv, IstGeloescht) VALUES (1, 340123450000002032, 2026, 2003, '2026-12-18', -1, 2501, 0, 2001, -1, 0)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, StuecklistenTyp, AuspraegungID, Bezeichnung1, Menge, Artikelnummer, MengeArt, MengeBasis) VALUES (1, 340123450000002032, 2026, 1, 0, 0, 'Emmentaler 1 kg', 60, 'PB-100', 0, 60)
GO
INSERT INTO ELBELORLagerbewegungsarten (Mandant, Bewegungsart, Bezeichnung, Bestandswirkung) SELECT 1, 'ZF', 'Zugang Fertigung', 1 WHERE NOT EXISTS (SELECT 1 FROM ELBELORLagerbewegungsarten WHERE Mandant = 1 AND Bewegungsart = 'ZF')
GO
UPDATE ELBELORVKBelegarten SET USER_PalettenEinlagerungsBelegarten = 'VKO' WHERE Kennzeichen = 'VLS'
GO
INSERT INTO ELBELORVKBelege (Mandant, BelID, Belegkennzeichen, Belegnummer, Belegdatum, Belegjahr, Periode, A0Empfaenger, WKz, VorID) VALUES (1, 2003, 'VKO', 2003, '2026-12-18', 2026, 2026012, 'D20000', 'EUR', 2900), (1, 2004, 'VLS', 2004, '2026-12-18', 2026, 2026012, 'D20000', 'EUR', 2900)
GO
INSERT INTO ELBELORVKBelegePositionen (Mandant, BelID, BelPosID, VorPosID, Position, Positionstyp, Artikelnummer, Bezeichnung1, Mengeneinheit, Menge, MengeBasis, Einzelpreis, Gesamtpreis) VALUES (1, 2003, 2301, 2950, 1, 1, 'PB-100', 'Emmentaler 1 kg', 'Stk', 48, 48, 0, 0), (1, 2004, 2401, 2950, 1, 1, 'PB-100', 'Emmentaler 1 kg', 'Stk', 0, 0, 0, 0)
GO
INSERT INTO abaVKPaletten (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, PalID, IstFreigegeben, IstInBestand, LagerplatzID, FreigabeStatus, Aktiv, IstGeloescht) VALUES (1, 2003, 2301, 0, 340123450000002049, 2026, 2004, -1, -1, 2001, 3, -1, 0), (1, 2003, 2301, 0, 340123450000002056, 2026, 2005, -1, -1, 2002, 3, -1, 0)
GO
INSERT INTO abaVKPalettenPos (Mandant, BelID, BelPosID, BelPosStID, Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, Bezeichnung1, Menge, MengeArt, MengeBasis, StuecklistenTyp) VALUES (1, 2003, 2301, 0, 340123450000002049, 2026, 1, 'PB-100', 0, 'Emmentaler 1 kg', 30, 0, 30, 0), (1, 2003, 2301, 0, 340123450000002056, 2026, 1, 'PB-100', 0, 'Emmentaler 1 kg', 18, 0, 18, 0)
GO
INSERT INTO abaPaletten (Mandant, Versandeinheit, Belegjahr, PalID, Herstellungsdatum, IstFreigegeben, ProdAuftragNr, IstInBestand, LagerplatzID, Aktiv, IstGeloescht) VALUES (1, 340123450000002049, 2026, 2004, '2026-12-17', -1, 2501, -1, 2001, -1, 0), (1, 340123450000002056, 2026, 2005, '2026-12-17', -1, 2501, -1, 2002, -1, 0)
GO
INSERT INTO abaPalettenPos (Mandant, Versandeinheit, Belegjahr, StID, StuecklistenTyp, AuspraegungID, Bezeichnung1, Menge, Artikelnummer, MengeArt, MengeBasis) VALUES (1, 340123450000002049, 2026, 1, 0, 0, 'Emmentaler 1 kg', 30, 'PB-100', 0, 30), (1, 340123450000002056, 2026, 1, 0, 0, 'Emmentaler 1 kg', 18, 'PB-100', 0, 18)
GO
