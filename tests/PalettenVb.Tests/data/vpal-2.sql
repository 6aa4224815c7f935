-- user fields of the label configuration (EtikettenConfigDataProvider.GetConfig reads them from the article and variant),
-- added where an earlier seed has not
IF COL_LENGTH('ELBELORArtikel', 'USER_CUinVKME') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_CUinVKME decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargeSofortFreigeben') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargeSofortFreigeben smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenProbeJePalette') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenProbeJePalette int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenProbeJePaletteWdhTyp') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenProbeJePaletteWdhTyp int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenSonderregel') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenSonderregel varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargennummerManuelleEingabe') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargennummerManuelleEingabe int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargennummerPraefix') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargennummerPraefix varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargennummerRegel') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargennummerRegel int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargennummerSuffix') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargennummerSuffix varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenwechselJeFertigungsauftrag') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenwechselJeFertigungsauftrag int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenwechselNachDatumswechsel') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenwechselNachDatumswechsel int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenwechselNachMenge') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenwechselNachMenge int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenwechselNachMengeDiff') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenwechselNachMengeDiff int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenwechselNachSchicht') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenwechselNachSchicht int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenwechselNachZeit') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenwechselNachZeit int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenwechselNachZeitME') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenwechselNachZeitME varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ChargenwechselWEFortsetzen') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ChargenwechselWEFortsetzen int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_DruckAnalysezertifikat') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_DruckAnalysezertifikat int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_FAChargeOhneMHDWechsel') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_FAChargeOhneMHDWechsel smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikelVarianten', 'USER_GewichtBasisBrutto') IS NULL BEGIN ALTER TABLE ELBELORArtikelVarianten ADD USER_GewichtBasisBrutto decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikelVarianten', 'USER_GewichtBasisNetto') IS NULL BEGIN ALTER TABLE ELBELORArtikelVarianten ADD USER_GewichtBasisNetto decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikelVarianten', 'USER_GewichtLMEBrutto') IS NULL BEGIN ALTER TABLE ELBELORArtikelVarianten ADD USER_GewichtLMEBrutto decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikelVarianten', 'USER_GewichtLMENetto') IS NULL BEGIN ALTER TABLE ELBELORArtikelVarianten ADD USER_GewichtLMENetto decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikelVarianten', 'USER_GewichtVKBrutto') IS NULL BEGIN ALTER TABLE ELBELORArtikelVarianten ADD USER_GewichtVKBrutto decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikelVarianten', 'USER_GewichtVKNetto') IS NULL BEGIN ALTER TABLE ELBELORArtikelVarianten ADD USER_GewichtVKNetto decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikelVarianten', 'USER_GewichtVPBrutto') IS NULL BEGIN ALTER TABLE ELBELORArtikelVarianten ADD USER_GewichtVPBrutto decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikelVarianten', 'USER_GewichtVPNetto') IS NULL BEGIN ALTER TABLE ELBELORArtikelVarianten ADD USER_GewichtVPNetto decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_HandelseinheitME') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_HandelseinheitME varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_IstChargeOhneMHD') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_IstChargeOhneMHD smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_IstScannerMHDAutovergabe') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_IstScannerMHDAutovergabe int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_LageHoehe') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_LageHoehe decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_Lagen') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_Lagen smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MHD') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MHD int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MHDME') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MHDME varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MHDManuelleEingabe') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MHDManuelleEingabe smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MHDSonderregel') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MHDSonderregel varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MHDVorlage') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MHDVorlage datetime NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MHDaufTagImMonat') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MHDaufTagImMonat smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MHDaufWochentag') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MHDaufWochentag smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MHDmax') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MHDmax int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MehrproduktionZulaessig') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MehrproduktionZulaessig int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MengeartHandelseinheit') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MengeartHandelseinheit smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MengeartVerbrauchereinheit') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MengeartVerbrauchereinheit smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MitChargenAnalysenEK') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MitChargenAnalysenEK int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MitChargenAnalysenVK') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MitChargenAnalysenVK int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_MitQSPruefung') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_MitQSPruefung smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_NVENummernkreis') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_NVENummernkreis varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PAO') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PAO int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PAOHinweis') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PAOHinweis varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PAOME') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PAOME varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalAssiAufteilungMengeManuell') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalAssiAufteilungMengeManuell int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PaletteMengeIstAenderbar') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PaletteMengeIstAenderbar smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettAnzahl') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettAnzahl int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettAnzahl2') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettAnzahl2 int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettAnzahlVk') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettAnzahlVk int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettDrucker') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettDrucker varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettDrucker2') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettDrucker2 varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettDruckerVk') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettDruckerVk varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettMitChargendialog') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettMitChargendialog int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettName') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettName varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettName2') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettName2 varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PalettenetikettNameVk') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PalettenetikettNameVk varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PickPlatzID') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PickPlatzID int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_PreisHandelseinheit1') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_PreisHandelseinheit1 decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ProbenetikettAnzahl') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ProbenetikettAnzahl int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ProbenetikettBericht') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ProbenetikettBericht varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_ProbenetikettDrucker') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_ProbenetikettDrucker varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_QSPruefungSperrgrund') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_QSPruefungSperrgrund varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_StckLage') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_StckLage smallint NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_UmrechnungHandelseinheit') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_UmrechnungHandelseinheit decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_UmrechnungPaletteVerbraucherVP') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_UmrechnungPaletteVerbraucherVP decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_UmrechnungVerbrauchereinheit') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_UmrechnungVerbrauchereinheit float NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VPVKUmrechnung') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VPVKUmrechnung decimal(21,8) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VaterpalettenEtikettAnzahl') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VaterpalettenEtikettAnzahl int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VaterpalettenEtikettBericht') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VaterpalettenEtikettBericht varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VaterpalettenEtikettDrucker') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VaterpalettenEtikettDrucker varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VaterpalettenEtikettLadungstraeger') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VaterpalettenEtikettLadungstraeger varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VerbraucherEinheitME') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VerbraucherEinheitME varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VerweildauerEndverbraucher') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VerweildauerEndverbraucher int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VerweildauerHersteller') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VerweildauerHersteller int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VerweildauerModus') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VerweildauerModus int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VerweildauerVerkaufsstelle') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VerweildauerVerkaufsstelle int NULL END
GO
IF COL_LENGTH('ELBELORArtikel', 'USER_VerweildauerZentrallager') IS NULL BEGIN ALTER TABLE ELBELORArtikel ADD USER_VerweildauerZentrallager int NULL END
GO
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
-- delivery notes VLS take their automatic load carriers from their pallets: pallet 340123450000002018 (one PB-EURO,
-- two PB-ZWL separators) on line 2101
IF COL_LENGTH('ELBELORVKBelegarten', 'USER_MitLadungstraegerAuto') IS NULL BEGIN ALTER TABLE ELBELORVKBelegarten ADD USER_MitLadungstraegerAuto smallint NULL END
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
-- pallet export of VLS documents: master pallet of 340123450000002018 (production order 2501, batch PB-CH-2001 of PB-100),
-- contact "Palettenexport" of D20000 with the mail address the export goes to
IF COL_LENGTH('ELBELORVKBelegarten', 'USER_PalettenExport') IS NULL BEGIN ALTER TABLE ELBELORVKBelegarten ADD USER_PalettenExport smallint NULL END
GO
IF COL_LENGTH('ELBELORVKBelegarten', 'USER_TransporteinheitenExport') IS NULL BEGIN ALTER TABLE ELBELORVKBelegarten ADD USER_TransporteinheitenExport smallint NULL END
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
IF COL_LENGTH('ELBELORAnsprechpartner', 'USER_PalettenExportDateiname') IS NULL BEGIN ALTER TABLE ELBELORAnsprechpartner ADD USER_PalettenExportDateiname varchar(255) NULL END
GO
-- mail of the export: general SMTP settings (server 127.0.0.1:2526, an SMTP sink in the tests) and the export's account setting
INSERT INTO USysSetup (Tree, Token, Property, [Value]) VALUES ('Admin', 'MailSettings', 'Versand', '1'), ('Admin', 'MailSettings', 'Server', '127.0.0.1'), ('Admin', 'MailSettings', 'Port', '2526')
GO
INSERT INTO KHKMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 250203710, 0, '*', 'SMTPServer:=127.0.0.1;ServerPort:=2526;POP3Authentication:=0')
GO
-- transport unit PB-TE-2001 (closed) bound for place 2001 of storage PBL, which exports with batches into
-- pal-export/te_<unit>_<document type>.txt (relative to the working folder) and mails it to
-- lager-pbl@firma.test; pallet 340123450000002025 of PB-100 (48 pieces, batch PB-CH-2002) on it
IF COL_LENGTH('ELBELORLagerorte', 'USER_ExportMitChargen') IS NULL BEGIN ALTER TABLE ELBELORLagerorte ADD USER_ExportMitChargen smallint NULL END
GO
IF COL_LENGTH('ELBELORLagerorte', 'USER_ExportDateiname') IS NULL BEGIN ALTER TABLE ELBELORLagerorte ADD USER_ExportDateiname varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORLagerorte', 'USER_ExportEMailEmpfaenger') IS NULL BEGIN ALTER TABLE ELBELORLagerorte ADD USER_ExportEMailEmpfaenger varchar(255) NULL END
GO
IF COL_LENGTH('ELBELORLagerorte', 'USER_ExportMengeMitNks') IS NULL BEGIN ALTER TABLE ELBELORLagerorte ADD USER_ExportMengeMitNks smallint NULL END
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
-- pre-picking: delivery notes VLS take their pallets from pre-picking documents VKO of the same process; process 2900 with
-- pre-picking 2003 (line 2301, pallets 340123450000002049 with 30 pieces of PB-100 in stock on place 2001 and
-- 340123450000002056 with 18 on place 2002) and delivery note 2004 (line 2401 of the same process line 2950, still without quantity)
IF COL_LENGTH('ELBELORVKBelegarten', 'USER_PalettenEinlagerungsBelegarten') IS NULL BEGIN ALTER TABLE ELBELORVKBelegarten ADD USER_PalettenEinlagerungsBelegarten varchar(255) NULL END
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
