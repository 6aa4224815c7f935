-- Stand-in for the Renlarex ERP database schema: the ERP's own tables (KHK*, ELBELOR*, USys*, dalnoVia*) that the
-- project reads and writes, with the columns it uses. The stand-in host (stubs/RenlarexHost) runs it on a new database.
GO
CREATE TABLE ELBELORMandanten (
    Eigenschaft int NOT NULL,
    Jahr smallint NOT NULL,
    Mandant smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    Wert varchar(255) NULL,
    Typ smallint NULL,
    Cache smallint NULL,
    Attribs int NULL,
    PartnerId varchar(255) NOT NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Eigenschaft, Jahr, PartnerId)
)
GO
CREATE TABLE ELBELORMandantenPerioden (
    Mandant smallint NOT NULL,
    PeriodeGesamt int NOT NULL,
    Jahr smallint NULL,
    Periode smallint NULL,
    Beginn datetime NULL,
    Ende datetime NULL,
    BezeichnungPeriode varchar(255) NULL,
    BezeichnungJahr varchar(255) NULL,
    BezeichnungKurz varchar(255) NULL,
    Gesperrt smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, PeriodeGesamt)
)
GO
CREATE TABLE USysSecurityUser (
    UserName varchar(255) NOT NULL,
    Name varchar(255) NULL,
    USER_LastClientName varchar(255) NULL,
    PRIMARY KEY (UserName)
)
GO
CREATE TABLE USysTan (
    Name varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    Wert int NULL,
    PRIMARY KEY (Name, Mandant)
)
GO
CREATE TABLE USysClassFields (
    Class varchar(255) NOT NULL,
    Field varchar(255) NOT NULL,
    Type smallint NULL,
    Description varchar(255) NULL,
    Size int NULL,
    Nullable smallint NULL,
    Locked smallint NULL,
    Readonly smallint NULL,
    DefaultValue varchar(255) NULL,
    ComboBoxMode smallint NULL,
    ComboBoxSource varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Class, Field)
)
GO
-- The user fields of the add-on that its code reads, as it registers them when it is set up (USysClassFields; the columns
-- are in the CREATE TABLEs of this file, those of the add-on's own tables in the module sql that creates them: serial
-- numbers 109 abaSeriennummern, feedback 034 abaPpsRueckmeldungenUserFields, label applicator 094
-- abaPalEtiApplikatorPaletten, MDE lines 160 abaMdeBelegePositionen). The class is the one the code reads the field for;
-- the type is the one the code reads and writes (1 flag, 3 short, 4 integer, 5 decimal, 8 date, 10 text, 12 memo).
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Charge', 'USER_EK', 5, 'EK', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenArbeitsplatz', 5, 'KostenArbeitsplatz', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenArbeitsplatzGesamt', 5, 'KostenArbeitsplatzGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenArbeitsplatzLohn', 5, 'KostenArbeitsplatzLohn', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenArbeitsplatzLohnGesamt', 5, 'KostenArbeitsplatzLohnGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenMaterial', 5, 'KostenMaterial', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenMaterialGesamt', 5, 'KostenMaterialGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenKosten', 5, 'KostenKosten', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenKostenGesamt', 5, 'KostenKostenGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenFremdfertigung', 5, 'KostenFremdfertigung', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenFremdfertigungGesamt', 5, 'KostenFremdfertigungGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenStillStand', 5, 'KostenStillStand', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenStillStandGesamt', 5, 'KostenStillStandGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenStillStandLohn', 5, 'KostenStillStandLohn', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenStillStandLohnGesamt', 5, 'KostenStillStandLohnGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenVerschnitt', 5, 'KostenVerschnitt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenVerschnittGesamt', 5, 'KostenVerschnittGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenWerkzeug', 5, 'KostenWerkzeug', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenWerkzeugGesamt', 5, 'KostenWerkzeugGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenGesamt', 5, 'KostenGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_Fertigungsmenge', 5, 'Fertigungsmenge', 255, -1, 0, 0, 0),
    ('Charge', 'USER_ArbeitsplatzAnzahlStunden', 5, 'ArbeitsplatzAnzahlStunden', 255, -1, 0, 0, 0),
    ('Charge', 'USER_ArbeitsplatzAnzahlStundenGesamt', 5, 'ArbeitsplatzAnzahlStundenGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_StillstandAnzahlStunden', 5, 'StillstandAnzahlStunden', 255, -1, 0, 0, 0),
    ('Charge', 'USER_StillstandAnzahlStundenGesamt', 5, 'StillstandAnzahlStundenGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_PreisLager', 5, 'PreisLager', 255, -1, 0, 0, 0),
    ('Charge', 'USER_PreisVK', 5, 'PreisVK', 255, -1, 0, 0, 0),
    ('Charge', 'USER_PreisEK', 5, 'PreisEK', 255, -1, 0, 0, 0),
    ('Charge', 'USER_PreisDifferenz', 5, 'PreisDifferenz', 255, -1, 0, 0, 0),
    ('Charge', 'USER_Zusatzkosten', 5, 'Zusatzkosten', 255, -1, 0, 0, 0),
    ('Charge', 'USER_ZusatzkostenGesamt', 5, 'ZusatzkostenGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenManuell', 5, 'KostenManuell', 255, -1, 0, 0, 0),
    ('Charge', 'USER_KostenManuellGesamt', 5, 'KostenManuellGesamt', 255, -1, 0, 0, 0),
    ('Charge', 'USER_IstKostenGeaendert', 1, 'IstKostenGeaendert', 255, -1, 0, 0, 0),
    ('Charge', 'USER_IstKostenManuell', 1, 'IstKostenManuell', 255, -1, 0, 0, 0),
    ('Charge', 'USER_FaBelID', 4, 'FaBelID', 255, -1, 0, 0, 0),
    ('Charge', 'USER_ErstelltDatum', 8, 'ErstelltDatum', 255, -1, 0, 0, 0),
    ('Charge', 'USER_ChargeExtern', 10, 'ChargeExtern', 255, -1, 0, 0, 0),
    ('Charge', 'USER_ChargeExternBemerkung', 10, 'ChargeExternBemerkung', 255, -1, 0, 0, 0),
    ('Charge', 'USER_Freigabedatum', 8, 'Freigabedatum', 255, -1, 0, 0, 0),
    ('Charge', 'USER_FreigegebenVon', 10, 'FreigegebenVon', 255, -1, 0, 0, 0),
    ('Charge', 'USER_IstFreigegeben', 3, 'IstFreigegeben', 2, -1, 0, 0, 0),
    ('Charge', 'USER_IstInaktiv', 1, 'IstInaktiv', 255, -1, 0, 0, 0),
    ('Charge', 'USER_Kostenstelle', 10, 'Kostenstelle', 255, -1, 0, 0, 0),
    ('Charge', 'USER_Kostentraeger', 10, 'Kostentraeger', 255, -1, 0, 0, 0),
    ('Charge', 'USER_MaschinenNr', 10, 'MaschinenNr', 255, -1, 0, 0, 0),
    ('Charge', 'USER_Probenpalette', 10, 'Probenpalette', 255, -1, 0, 0, 0),
    ('Charge', 'USER_SchichtID', 4, 'SchichtID', 255, -1, 0, 0, 0),
    ('Charge', 'USER_Schichtnummer', 4, 'Schichtnummer', 255, -1, 0, 0, 0),
    ('Charge', 'USER_Sperrgrund', 3, 'Sperrgrund', 255, -1, 0, 0, 0),
    ('Charge', 'USER_AuslieferterminHersteller', 8, 'AuslieferterminHersteller', 255, -1, 0, 0, 0),
    ('Charge', 'USER_AuslieferterminVerkaufsstelle', 8, 'AuslieferterminVerkaufsstelle', 255, -1, 0, 0, 0),
    ('Charge', 'USER_AuslieferterminZentrallager', 8, 'AuslieferterminZentrallager', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('VKBelegart', 'USER_ChargenpreisModus', 3, 'ChargenpreisModus', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_ChargenpreisBasisBelegart', 10, 'ChargenpreisBasisBelegart', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MitEtikettierung', 1, 'MitEtikettierung', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MitEtikettierungRFID', 1, 'MitEtikettierungRFID', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MitPostetikett', 1, 'MitPostetikett', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_ChargenExport', 3, 'ChargenExport', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_EtikettDrucker', 10, 'EtikettDrucker', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_ExportModus', 3, 'ExportModus', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_IstKonditionenDrucken', 1, 'IstKonditionenDrucken', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_IstKonditionenSortieren', 1, 'IstKonditionenSortieren', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_IstStaffelKonditionenAuto', 1, 'IstStaffelKonditionenAuto', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MdeBelegFreigabeMengeModus', 3, 'MdeBelegFreigabeMengeModus', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MdeUebernahmeBearbeiterZielbeleg', 3, 'MdeUebernahmeBearbeiterZielbeleg', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MdeUebernahmeLieferterminZielbeleg', 3, 'MdeUebernahmeLieferterminZielbeleg', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MitKalkulationGewichte', 1, 'MitKalkulationGewichte', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MitLadungstraeger', 1, 'MitLadungstraeger', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MitLadungstraegerAuto', 1, 'MitLadungstraegerAuto', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MitQSPruefProtokoll', 1, 'MitQSPruefProtokoll', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MitVersandeinheiten', 1, 'MitVersandeinheiten', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_MitVersandeinheitenErfassung', 1, 'MitVersandeinheitenErfassung', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_PalettenExport', 3, 'PalettenExport', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_PruefeAuslieferungAb', 3, 'PruefeAuslieferungAb', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_PruefeVerfuegbarkeitBelegBeforeSave', 3, 'PruefeVerfuegbarkeitBelegBeforeSave', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_PruefeVerfuegbarkeitBelegTransform', 3, 'PruefeVerfuegbarkeitBelegTransform', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_ReservierungModus', 3, 'ReservierungModus', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_ReservierungModusErfassung', 3, 'ReservierungModusErfassung', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_ReservierungWirkung', 3, 'ReservierungWirkung', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_TransporteinheitenExport', 3, 'TransporteinheitenExport', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_UebernahmeLieferterminAusVorbeleg', 1, 'UebernahmeLieferterminAusVorbeleg', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_UebernahmeWkzAusVorbeleg', 1, 'UebernahmeWkzAusVorbeleg', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_UebernahmeZusatzkostenVorbeleg', 1, 'UebernahmeZusatzkostenVorbeleg', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_UebernahmeZuschlagVorbeleg', 1, 'UebernahmeZuschlagVorbeleg', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_VerleihBewegungsartKennung', 3, 'VerleihBewegungsartKennung', 255, -1, 0, 0, 0),
    ('VKBelegart', 'USER_ZusatzkostenWirkung', 3, 'ZusatzkostenWirkung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('EKBelegart', 'USER_MitEtikettierung', 1, 'MitEtikettierung', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_MitEtikettierungRFID', 1, 'MitEtikettierungRFID', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_MitPostetikett', 1, 'MitPostetikett', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_AutoZubehoer', 1, 'AutoZubehoer', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_EtikettDrucker', 10, 'EtikettDrucker', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_MdeUebernahmeBearbeiterZielbeleg', 3, 'MdeUebernahmeBearbeiterZielbeleg', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_MdeUebernahmeLieferterminZielbeleg', 3, 'MdeUebernahmeLieferterminZielbeleg', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_MitChargenAnalysenKto', 1, 'MitChargenAnalysenKto', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_ReservierungModus', 3, 'ReservierungModus', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_ReservierungModusErfassung', 3, 'ReservierungModusErfassung', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_ReservierungWirkung', 3, 'ReservierungWirkung', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_UebernahmeZusatzkostenVorbeleg', 1, 'UebernahmeZusatzkostenVorbeleg', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_VerleihBewegungsartKennung', 3, 'VerleihBewegungsartKennung', 255, -1, 0, 0, 0),
    ('EKBelegart', 'USER_ZusatzkostenWirkung', 3, 'ZusatzkostenWirkung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Lagerbewegungsart', 'USER_MitEtikettierungRFID', 1, 'MitEtikettierungRFID', 255, -1, 0, 0, 0),
    ('Lagerbewegungsart', 'USER_MitEtikettierung', 1, 'MitEtikettierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Kontokorrent', 'USER_MitPostetikett', 1, 'MitPostetikett', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_CharAnaLiefBewertung', 10, 'CharAnaLiefBewertung', 1, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_CharAnaLiefBewertungAbDatum', 8, 'CharAnaLiefBewertungAbDatum', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_MitReservierung', 1, 'MitReservierung', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_AnlieferungTage', 3, 'AnlieferungTage', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_CheckFreigabeStatusChFuerStatusOP', 1, 'CheckFreigabeStatusChFuerStatusOP', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_Crossdocking', 10, 'Crossdocking', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_DruckAnalysezertifikat', 1, 'DruckAnalysezertifikat', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_Konditionsliste', 10, 'Konditionsliste', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_LieferantenNR', 10, 'LieferantenNR', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_LieferungChargenrein', 1, 'LieferungChargenrein', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_MdeMemo', 12, 'MdeMemo', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_Nachlieferung', 1, 'Nachlieferung', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_OhneVerpackungStatistikmengen', 1, 'OhneVerpackungStatistikmengen', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_PdfExport', 1, 'PdfExport', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_PalEtikettVkDrucken', 10, 'PalEtikettVkDrucken', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_SpracheRessListe', 10, 'SpracheRessListe', 10, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_Teilmengenlieferung', 1, 'Teilmengenlieferung', 255, -1, 0, 0, 0),
    ('Kontokorrent', 'USER_UebernahmeZuschlagVorbeleg', 1, 'UebernahmeZuschlagVorbeleg', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Artikel', 'USER_PpsMaLagerplatzSetzen', 1, 'PpsMaLagerplatzSetzen', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PalettenetikettName', 10, 'PalettenetikettName', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PalettenetikettDrucker', 10, 'PalettenetikettDrucker', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PalettenetikettAnzahl', 4, 'PalettenetikettAnzahl', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PalettenetikettName2', 10, 'PalettenetikettName2', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PalettenetikettDrucker2', 10, 'PalettenetikettDrucker2', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PalettenetikettAnzahl2', 4, 'PalettenetikettAnzahl2', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PalettenetikettNameVk', 10, 'PalettenetikettNameVk', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PalettenetikettDruckerVk', 10, 'PalettenetikettDruckerVk', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PalettenetikettAnzahlVk', 4, 'PalettenetikettAnzahlVk', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VaterpalettenEtikettBericht', 10, 'VaterpalettenEtikettBericht', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VaterpalettenEtikettDrucker', 10, 'VaterpalettenEtikettDrucker', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VaterpalettenEtikettAnzahl', 4, 'VaterpalettenEtikettAnzahl', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VaterpalettenEtikettLadungstraeger', 10, 'VaterpalettenEtikettLadungstraeger', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_EANPalette', 10, 'EANPalette', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_EANUnterVP', 10, 'EANUnterVP', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_EANHandelseinheit', 10, 'EANHandelseinheit', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_NVENummernkreis', 10, 'NVENummernkreis', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VPVKUmrechnung', 5, 'VPVKUmrechnung', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_UmrechnungPaletteVerbraucherVP', 5, 'UmrechnungPaletteVerbraucherVP', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_CUinVKME', 5, 'CUinVKME', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_UmrechnungHandelseinheit', 5, 'UmrechnungHandelseinheit', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_UmrechnungVerbrauchereinheit', 5, 'UmrechnungVerbrauchereinheit', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MengeartHandelseinheit', 3, 'MengeartHandelseinheit', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MengeartVerbrauchereinheit', 3, 'MengeartVerbrauchereinheit', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VerbraucherEinheitME', 10, 'VerbraucherEinheitME', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PaletteMengeIstAenderbar', 1, 'PaletteMengeIstAenderbar', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_StckLage', 3, 'StckLage', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_Lagen', 3, 'Lagen', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_LageHoehe', 5, 'LageHoehe', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_ChargennummerRegel', 4, 'ChargennummerRegel', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_ChargenSonderregel', 10, 'ChargenSonderregel', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_ChargennummerPraefix', 10, 'ChargennummerPraefix', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_ChargennummerSuffix', 10, 'ChargennummerSuffix', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_ChargeSofortFreigeben', 1, 'ChargeSofortFreigeben', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MHDSonderregel', 10, 'MHDSonderregel', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_IstChargeOhneMHD', 1, 'IstChargeOhneMHD', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MHDVorlage', 8, 'MHDVorlage', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MHDME', 10, 'MHDME', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MHD', 4, 'MHD', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MHDMax', 4, 'MHDMax', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MHDaufWochentag', 3, 'MHDaufWochentag', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MHDaufTagImMonat', 3, 'MHDaufTagImMonat', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerRegel', 4, 'SeriennummerRegel', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerSonderregel', 10, 'SeriennummerSonderregel', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerPraefix', 10, 'SeriennummerPraefix', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerSuffix', 10, 'SeriennummerSuffix', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerSofortFreigeben', 1, 'SeriennummerSofortFreigeben', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_IstSeriennummerOhneMHD', 1, 'IstSeriennummerOhneMHD', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerMHDVorlage', 8, 'SeriennummerMHDVorlage', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerMHDME', 10, 'SeriennummerMHDME', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerMHD', 4, 'SeriennummerMHD', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerMHDMax', 4, 'SeriennummerMHDMax', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerMHDaufWochentag', 3, 'SeriennummerMHDaufWochentag', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerMHDaufTagImMonat', 3, 'SeriennummerMHDaufTagImMonat', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerMHDSonderregel', 10, 'SeriennummerMHDSonderregel', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MitReservierungVK', 1, 'MitReservierungVK', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_ChargennummerManuelleEingabe', 4, 'ChargennummerManuelleEingabe', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_IstExterneChargeNotwendig', 1, 'IstExterneChargeNotwendig', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MHDManuelleEingabe', 3, 'MHDManuelleEingabe', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerManuelleEingabe', 3, 'SeriennummerManuelleEingabe', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_SeriennummerMHDManuelleEingabe', 3, 'SeriennummerMHDManuelleEingabe', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_IstPalettenArtikel', 3, 'IstPalettenArtikel', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_AnnahmeschlussWochentag', 3, 'AnnahmeschlussWochentag', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_DruckAnalysezertifikat', 3, 'DruckAnalysezertifikat', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_ErwDruckChargendokErforderlich', 1, 'ErwDruckChargendokErforderlich', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_EtikettPreis', 1, 'EtikettPreis', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_HandelseinheitME', 10, 'HandelseinheitME', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_IstMengeVPManuell', 1, 'IstMengeVPManuell', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_IstPackstueck', 1, 'IstPackstueck', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_IstVerleihartikel', 1, 'IstVerleihartikel', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MdeMemo', 12, 'MdeMemo', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MehrproduktionZulaessig', 1, 'MehrproduktionZulaessig', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MengeArtColli', 3, 'MengeArtColli', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MitChargenAnalysenEK', 1, 'MitChargenAnalysenEK', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_MitChargenAnalysenVK', 1, 'MitChargenAnalysenVK', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_Nachlieferung', 1, 'Nachlieferung', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_OCDate', 8, 'OCDate', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_OhneVerpackungStatistikmengen', 1, 'OhneVerpackungStatistikmengen', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_PickPlatzID', 4, 'PickPlatzID', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_Qualitaetssicherungszeit', 3, 'Qualitaetssicherungszeit', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_RetrogradBuchen', 1, 'RetrogradBuchen', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VerleihungPartiepflicht', 1, 'VerleihungPartiepflicht', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VerweildauerEndverbraucher', 4, 'VerweildauerEndverbraucher', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VerweildauerHersteller', 4, 'VerweildauerHersteller', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VerweildauerModus', 4, 'VerweildauerModus', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VerweildauerVerkaufsstelle', 4, 'VerweildauerVerkaufsstelle', 255, -1, 0, 0, 0),
    ('Artikel', 'USER_VerweildauerZentrallager', 4, 'VerweildauerZentrallager', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('ArtikelVarianten', 'USER_GewichtBasisNetto', 5, 'GewichtBasisNetto', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_GewichtBasisBrutto', 5, 'GewichtBasisBrutto', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_GewichtLMENetto', 5, 'GewichtLMENetto', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_GewichtLMEBrutto', 5, 'GewichtLMEBrutto', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_GewichtVKNetto', 5, 'GewichtVKNetto', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_GewichtVKBrutto', 5, 'GewichtVKBrutto', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_GewichtVPNetto', 5, 'GewichtVPNetto', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_GewichtVPBrutto', 5, 'GewichtVPBrutto', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_MengeVerfuegbarHeute', 5, 'MengeVerfuegbarHeute', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_NaehrwertHinweis', 10, 'NaehrwertHinweis', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_NaehrwertMEProHundert', 10, 'NaehrwertMEProHundert', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_NaehrwertPortionME', 10, 'NaehrwertPortionME', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_NaehrwertPortionMenge', 5, 'NaehrwertPortionMenge', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_NaehrwertPortionMengeNks', 3, 'NaehrwertPortionMengeNks', 255, -1, 0, 0, 0),
    ('ArtikelVarianten', 'USER_Produktionsvorlaufzeit', 3, 'Produktionsvorlaufzeit', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Seriennummer', 'USER_ErstelltDatum', 8, 'ErstelltDatum', 8, -1, 0, 0, 0),
    ('Seriennummer', 'USER_SerienNrExtern', 10, 'SerienNrExtern', 255, -1, 0, 0, 0),
    ('Seriennummer', 'USER_SerienNrExternBemerkung', 10, 'SerienNrExternBemerkung', 255, -1, 0, 0, 0),
    ('Seriennummer', 'USER_FaBelID', 4, 'FaBelID', 4, -1, 0, 0, 0),
    ('Seriennummer', 'USER_Freigabedatum', 8, 'Freigabedatum', 8, -1, 0, 0, 0),
    ('Seriennummer', 'USER_FreigegebenVon', 10, 'FreigegebenVon', 255, -1, 0, 0, 0),
    ('Seriennummer', 'USER_IstFreigegeben', 1, 'IstFreigegeben', 2, -1, 0, 0, 0),
    ('Seriennummer', 'USER_IstInaktiv', 1, 'IstInaktiv', 2, -1, 0, 0, 0),
    ('Seriennummer', 'USER_Kostenstelle', 10, 'Kostenstelle', 255, -1, 0, 0, 0),
    ('Seriennummer', 'USER_Kostentraeger', 10, 'Kostentraeger', 255, -1, 0, 0, 0),
    ('Seriennummer', 'USER_MaschinenNr', 10, 'MaschinenNr', 255, -1, 0, 0, 0),
    ('Seriennummer', 'USER_Probenpalette', 10, 'Probenpalette', 255, -1, 0, 0, 0),
    ('Seriennummer', 'USER_SchichtID', 4, 'SchichtID', 4, -1, 0, 0, 0),
    ('Seriennummer', 'USER_Schichtnummer', 4, 'Schichtnummer', 2, -1, 0, 0, 0),
    ('Seriennummer', 'USER_Sperrgrund', 3, 'Sperrgrund', 2, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('EKBeleg', 'USER_CharAnaLiefBewertungIgnore', 1, 'CharAnaLiefBewertungIgnore', 255, -1, 0, 0, 0),
    ('EKBeleg', 'USER_Abgangsort', 10, 'Abgangsort', 50, -1, 0, 0, 0),
    ('EKBeleg', 'USER_IstSteuercodeByOL', 1, 'IstSteuercodeByOL', 255, -1, 0, 0, 0),
    ('EKBeleg', 'USER_MdeErfasser', 10, 'MdeErfasser', 255, -1, 0, 0, 0),
    ('EKBeleg', 'USER_MdeKommissionierStatus', 3, 'MdeKommissionierStatus', 255, -1, 0, 0, 0),
    ('EKBeleg', 'USER_Standort', 10, 'Standort', 255, -1, 0, 0, 0),
    ('EKBeleg', 'USER_VerleihJobID', 4, 'VerleihJobID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Fertigungsauftrag', 'USER_ChargePalVorlage', 10, 'ChargePalVorlage', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_StatusVEEtikettierung', 3, 'StatusVEEtikettierung', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_ArbeitsplatzVEEtikettierung', 10, 'ArbeitsplatzVEEtikettierung', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_DruckerVEEtikettierung', 10, 'DruckerVEEtikettierung', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_FALetztesMHD', 8, 'FALetztesMHD', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_MengeHandelseinheitVEEtikettierung', 5, 'MengeHandelseinheitVEEtikettierung', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_FertigungsmengeAlt', 5, 'FertigungsmengeAlt', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_IstMengeGesamtFM', 5, 'IstMengeGesamtFM', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_IstVerfuegbarkeitBedarfsdecker', 1, 'IstVerfuegbarkeitBedarfsdecker', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_MDEAutoAnalgeDatum', 8, 'MDEAutoAnalgeDatum', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_MDEAutoAnlageCharge', 10, 'MDEAutoAnlageCharge', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_MDEAutoAnlageVerfallsdatum', 8, 'MDEAutoAnlageVerfallsdatum', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_Reihenfolge', 4, 'Reihenfolge', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_SollendterminInklPuffer', 8, 'SollendterminInklPuffer', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_SollstartterminInklPuffer', 8, 'SollstartterminInklPuffer', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_SourceBelID', 4, 'SourceBelID', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_Sperrstatus', 3, 'Sperrstatus', 255, -1, 0, 0, 0),
    ('Fertigungsauftrag', 'USER_Standort', 10, 'Standort', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('PpsFaBelegePositionen', 'USER_DruckerVEEtikettierung', 10, 'DruckerVEEtikettierung', 255, -1, 0, 0, 0),
    ('PpsFaBelegePositionen', 'USER_IstPackstueck', 1, 'IstPackstueck', 255, -1, 0, 0, 0),
    ('PpsFaBelegePositionen', 'USER_MitUnterAuftragZusammenfassen', 1, 'MitUnterAuftragZusammenfassen', 255, -1, 0, 0, 0),
    ('PpsFaBelegePositionen', 'USER_RetrogradFertMengeAlt', 5, 'RetrogradFertMengeAlt', 255, -1, 0, 0, 0),
    ('PpsFaBelegePositionen', 'USER_RetrogradMengeAlt', 5, 'RetrogradMengeAlt', 255, -1, 0, 0, 0),
    ('PpsFaBelegePositionen', 'USER_RetrogradSollMengeAlt', 5, 'RetrogradSollMengeAlt', 255, -1, 0, 0, 0),
    ('PpsFaBelegePositionen', 'USER_UebernahmeChargeInFertigartikel', 1, 'UebernahmeChargeInFertigartikel', 255, -1, 0, 0, 0),
    ('PpsFaBelegePositionen', 'USER_UebernahmeSeriennummerInFertigartikel', 1, 'UebernahmeSeriennummerInFertigartikel', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('PpsArbeitsplaetze', 'USER_DruckerVEEtikettierung', 10, 'DruckerVEEtikettierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Adresse', 'USER_EmpfaengerExtern', 10, 'EmpfaengerExtern', 255, -1, 0, 0, 0),
    ('Adresse', 'USER_ILN', 10, 'ILN', 255, -1, 0, 0, 0),
    ('Adresse', 'USER_KundeVKPreis', 10, 'KundeVKPreis', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Lager', 'USER_ReservierungPps', 3, 'ReservierungPps', 255, -1, 0, 0, 0),
    ('Lager', 'USER_ReservierungVerkauf', 3, 'ReservierungVerkauf', 255, -1, 0, 0, 0),
    ('Lager', 'USER_Standort', 10, 'Standort', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('VKBeleg', 'USER_Abgangsort', 10, 'Abgangsort', 50, -1, 0, 0, 0),
    ('VKBeleg', 'USER_AnzahlVersandeinheiten', 4, 'AnzahlVersandeinheiten', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_AnzahlVersandeinheitenDezimal', 5, 'AnzahlVersandeinheitenDezimal', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_Bruttogewicht', 5, 'Bruttogewicht', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_EDIFACTR', 10, 'EDIFACTR', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_Fixtermin', 8, 'Fixtermin', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_IstPreisbasisLiefertermin', 1, 'IstPreisbasisLiefertermin', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_IstStaffelKonditionenAuto', 1, 'IstStaffelKonditionenAuto', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_IstSteuercodeByOL', 1, 'IstSteuercodeByOL', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_KondBasisWirksamBetrag', 5, 'KondBasisWirksamBetrag', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_Konditionsliste', 10, 'Konditionsliste', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_LadungstraegerJobID', 4, 'LadungstraegerJobID', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_MdeErfasser', 10, 'MdeErfasser', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_MdeKommissionierStatus', 3, 'MdeKommissionierStatus', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_Nettogewicht', 5, 'Nettogewicht', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_OCDate', 8, 'OCDate', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_Spedition', 10, 'Spedition', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_Standort', 10, 'Standort', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_VerfuegbarkeitWarnung', 10, 'VerfuegbarkeitWarnung', 255, -1, 0, 0, 0),
    ('VKBeleg', 'USER_VerleihJobID', 4, 'VerleihJobID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('VKBelegPosition', 'USER_AnzahlVersandeinheiten', 4, 'AnzahlVersandeinheiten', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_AnzahlVersandeinheitenDezimal', 5, 'AnzahlVersandeinheitenDezimal', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_Bruttogewicht', 5, 'Bruttogewicht', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_ColliAnzahl', 5, 'ColliAnzahl', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_Fertigungmenge', 5, 'Fertigungmenge', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_Fertigungvariante', 10, 'Fertigungvariante', 20, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_Fixtermin', 8, 'Fixtermin', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_GesamtpreisInternEwFibu', 5, 'GesamtpreisInternEwFibu', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_KondEinzelPreis', 5, 'KondEinzelPreis', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_KonditionenBetrag', 5, 'KonditionenBetrag', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_KonditionenBetragNichtWirksam', 5, 'KonditionenBetragNichtWirksam', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_KonditionenSatz', 5, 'KonditionenSatz', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_KonditionenSatzNichtWirksam', 5, 'KonditionenSatzNichtWirksam', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_KonditionUnterdruecken', 1, 'KonditionUnterdruecken', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_KondOriginalPreis', 5, 'KondOriginalPreis', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_KondOriginalPreisManuell', 1, 'KondOriginalPreisManuell', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_KondOriginalRabatt', 5, 'KondOriginalRabatt', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_LieferterminUrsprung', 8, 'LieferterminUrsprung', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_MengeVP', 5, 'MengeVP', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_Nettogewicht', 5, 'Nettogewicht', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_OCDate', 8, 'OCDate', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_PalettenLadungstraeger', 10, 'PalettenLadungstraeger', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_PalettenLadungstraegerLange', 10, 'PalettenLadungstraegerLange', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_ReferenzBelPosID', 4, 'ReferenzBelPosID', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_VerfuegbarkeitIstFehler', 1, 'VerfuegbarkeitIstFehler', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_VerleihBuchungID', 4, 'VerleihBuchungID', 255, -1, 0, 0, 0),
    ('VKBelegPosition', 'USER_ZusatzKostenGesamtEW', 5, 'ZusatzKostenGesamtEW', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('EKBelegPosition', 'USER_ColliAnzahl', 5, 'ColliAnzahl', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_GesamtpreisInternEwFibu', 5, 'GesamtpreisInternEwFibu', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_LieferterminUrsprung', 8, 'LieferterminUrsprung', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_MengeVP', 5, 'MengeVP', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_ReferenzBelPosID', 4, 'ReferenzBelPosID', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_UrsprungsID', 4, 'UrsprungsID', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_VerleihBuchungID', 4, 'VerleihBuchungID', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_ZubehoerID', 4, 'ZubehoerID', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_ZubehoerKennung', 3, 'ZubehoerKennung', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_ZubehoerText', 10, 'ZubehoerText', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_ZubehoerTextHTML', 10, 'ZubehoerTextHTML', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_ZubehoerTextRTF', 10, 'ZubehoerTextRTF', 255, -1, 0, 0, 0),
    ('EKBelegPosition', 'USER_ZusatzKostenGesamtEW', 5, 'ZusatzKostenGesamtEW', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Inventur', 'USER_MDEInventurmethode', 3, 'MDEInventurmethode', 255, -1, 0, 0, 0),
    ('Inventur', 'USER_OhneNVEBehandlung', 1, 'OhneNVEBehandlung', 255, -1, 0, 0, 0),
    ('Inventur', 'USER_Standort', 10, 'Standort', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('Rahmenvertrag', 'USER_Standort', 10, 'Standort', 255, -1, 0, 0, 0),
    ('Rahmenvertrag', 'USER_Zk1Betrag', 5, 'Zk1Betrag', 255, -1, 0, 0, 0),
    ('Rahmenvertrag', 'USER_Zk1Kostenart', 10, 'Zk1Kostenart', 20, -1, 0, 0, 0),
    ('Rahmenvertrag', 'USER_Zk1Prozentsatz', 5, 'Zk1Prozentsatz', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('abaPpsRueckmeldung', 'USER_BatchId', 4, 'BatchId', 255, -1, 0, 0, 0),
    ('abaPpsRueckmeldung', 'USER_ErfassungsTyp', 3, 'ErfassungsTyp', 255, -1, 0, 0, 0),
    ('abaPpsRueckmeldung', 'USER_IstRuesten', 1, 'IstRuesten', 255, -1, 0, 0, 0),
    ('abaPpsRueckmeldung', 'USER_IstVerwendetInGesamtFM', 1, 'IstVerwendetInGesamtFM', 255, -1, 0, 0, 0),
    ('abaPpsRueckmeldung', 'USER_IstZusatzVerbrauch', 1, 'IstZusatzVerbrauch', 255, -1, 0, 0, 0),
    ('abaPpsRueckmeldung', 'USER_Nachstellung', 1, 'Nachstellung', 255, -1, 0, 0, 0),
    ('abaPpsRueckmeldung', 'USER_RueckmeldungArt', 3, 'RueckmeldungArt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('ApplikatorPaletten', 'USER_IgnoreVerarbeiten', 1, 'IgnoreVerarbeiten', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES
    ('MDE-Belegposition', 'USER_ColliAnzahl', 4, 'ColliAnzahl', 255, -1, 0, 0, 0),
    ('MDE-Belegposition', 'USER_KommissionierPrio', 3, 'KommissionierPrio', 255, -1, 0, 0, 0)
GO
CREATE TABLE USysPrinters (
    Bericht varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    UserName varchar(255) NOT NULL,
    ComputerName varchar(255) NOT NULL,
    Drucker varchar(255) NULL,
    PRIMARY KEY (Bericht, Mandant, UserName, ComputerName)
)
GO
CREATE TABLE ELBELORMitarbeiter (
    Mandant smallint NOT NULL,
    Nummer varchar(255) NOT NULL,
    UserName varchar(255) NULL,
    Name varchar(255) NULL,
    Gruppe varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Aktiv smallint NULL,
    Kartennummer varchar(255) NULL,
    Verrechnungssatz decimal(21,8) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Nummer)
)
GO
CREATE TABLE tELBELORProtokoll (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConnID int NULL,
    ProtokollTyp int NULL,
    BelegID int NULL,
    Belegnummer varchar(255) NULL,
    Belegdatum datetime NULL,
    Belegjahr smallint NULL,
    Belegart varchar(255) NULL,
    Kto varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Wkz varchar(255) NULL,
    FehlerID int NULL,
    FehlerText varchar(max) NULL,
    StatusKz smallint NULL,
    Anzahl1 int NULL,
    Anzahl2 int NULL,
    Betrag decimal(19,6) NULL,
    Betrag2 decimal(19,6) NULL,
    Betrag3 decimal(19,6) NULL,
    Betrag4 decimal(19,6) NULL,
    Betrag5 decimal(19,6) NULL,
    Betrag6 decimal(19,6) NULL,
    Text1 varchar(max) NULL,
    Text2 varchar(max) NULL,
    Text3 varchar(max) NULL,
    Text4 varchar(max) NULL,
    Text5 varchar(max) NULL,
    Text6 varchar(max) NULL,
    Text7 varchar(max) NULL,
    Text8 varchar(max) NULL,
    Datum1 datetime NULL,
    Datum2 datetime NULL,
    Datum3 datetime NULL,
    Betrag7 decimal(19,6) NULL
)
GO
CREATE TABLE ELBELORArtikel (
    Artikelnummer varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Langtext varchar(max) NULL,
    Dimensionstext varchar(255) NULL,
    Memo varchar(255) NULL,
    Artikelgruppe varchar(255) NULL,
    Ersatzartikelnummer varchar(255) NULL,
    Hersteller varchar(255) NULL,
    HArtikelnummer varchar(255) NULL,
    Steuerklasse smallint NULL,
    Erloescode smallint NULL,
    Wareneingangscode smallint NULL,
    Wareneinsatzcode smallint NULL,
    Warenbestandcode smallint NULL,
    SachkontoVK varchar(255) NULL,
    SachkontoEK varchar(255) NULL,
    SachkontoWZ varchar(255) NULL,
    SachkontoWB varchar(255) NULL,
    IstEinmalartikel smallint NULL,
    IstProvisionierbar smallint NULL,
    Nachweispflicht smallint NULL,
    Verkaufsmengeneinheit varchar(255) NULL,
    MengenberechnungVK varchar(255) NULL,
    DezimalstellenVK smallint NULL,
    UmrechnungsfaktorVK decimal(19,6) NULL,
    VerpackungseinheitVK varchar(255) NULL,
    UmrechnungsfaktorVPVK decimal(19,6) NULL,
    PreiseinheitVK smallint NULL,
    Basismengeneinheit varchar(255) NULL,
    DezimalstellenBasis smallint NULL,
    Lagermengeneinheit varchar(255) NULL,
    DezimalstellenLager smallint NULL,
    UmrechnungsFaktorLME decimal(19,6) NULL,
    Lagerfuehrung smallint NULL,
    Lagerplatzzuordnung smallint NULL,
    Gewichtseinheit varchar(255) NULL,
    PreispflegeEK smallint NULL,
    IstBestellartikel smallint NULL,
    IstVerkaufsartikel smallint NULL,
    Stuecklistentyp smallint NULL,
    IstKundenkartei smallint NULL,
    IstLieferantenkartei smallint NULL,
    IstRabattfaehig smallint NULL,
    Gemeinkostenzuschlag decimal(19,6) NULL,
    Bezugskostenzuschlag decimal(19,6) NULL,
    Gewinnzuschlag decimal(19,6) NULL,
    Bewertungssatz varchar(255) NULL,
    Kostenstelle varchar(255) NULL,
    Kostentraeger varchar(255) NULL,
    IstFavorit smallint NULL,
    IstVorlage smallint NULL,
    Chargenpflicht smallint NULL,
    Warennummer varchar(255) NULL,
    Ursprungsregion varchar(255) NULL,
    Ursprungsland varchar(255) NULL,
    StatWertEingang decimal(19,6) NULL,
    StatWertVersendung decimal(19,6) NULL,
    Eigenmasse decimal(19,6) NULL,
    Rabattgruppe varchar(255) NULL,
    Laenge decimal(19,6) NULL,
    Breite decimal(19,6) NULL,
    Hoehe decimal(19,6) NULL,
    IntrastatMengeneinheit varchar(255) NULL,
    UmrechnungsfaktorIntraME decimal(19,6) NULL,
    DezimalstellenIntraME smallint NULL,
    Hauptartikelgruppe varchar(255) NULL,
    Vaterartikelgruppe varchar(255) NULL,
    Grundpreiseinheit varchar(255) NULL,
    UmrechnungsfaktorGP decimal(19,6) NULL,
    GrundpreisBasis decimal(19,6) NULL,
    PlatzID int NULL,
    Entnahmeverfahren varchar(255) NULL,
    Variante varchar(255) NULL,
    Inventurmethode smallint NULL,
    Aktiv smallint NULL,
    Artikelart smallint NULL,
    RessourcenRef varchar(255) NULL,
    Zeichnungsnummer varchar(255) NULL,
    GemeinkostenID varchar(255) NULL,
    MinimaleLosgroesse decimal(19,6) NULL,
    MaximaleLosgroesse decimal(19,6) NULL,
    IstFertigungsartikel smallint NULL,
    IstUnterbaugruppe smallint NULL,
    IstErsatzteil smallint NULL,
    IstVerschleissteil smallint NULL,
    Schwundart varchar(255) NULL,
    Schwund decimal(19,6) NULL,
    PKonfigIstKonfigArtikel smallint NULL,
    PKonfigAnwendung varchar(255) NULL,
    IstFremdleistung smallint NULL,
    DezimalstellenPreis smallint NULL,
    Verbrauchsteuer smallint NULL,
    StatVerfahren smallint NULL,
    Bestimmungsregion varchar(255) NULL,
    KalkulationsLosgroesse decimal(19,6) NULL,
    DimensionstextHTML varchar(255) NULL,
    DimensionstextRTF varchar(255) NULL,
    Besteuerungsart smallint NULL,
    LangtextHTML varchar(max) NULL,
    LangtextRTF varchar(max) NULL,
    Herkunft smallint NULL,
    IstSkontierfaehig smallint NULL,
    Seriennummernpflicht smallint NULL,
    USER_MdeMemo varchar(max) NULL,
    USER_EANHandelseinheit varchar(255) NULL,
    USER_EANPalette varchar(255) NULL,
    USER_EANUnterVP varchar(255) NULL,
    USER_IstPackstueck smallint NULL,
    USER_IstPalettenArtikel smallint NULL,
    USER_ChargennummerRegel int NULL,
    USER_IstExterneChargeNotwendig smallint NULL,
    USER_IstChargeOhneMHD smallint NULL,
    USER_MHDManuelleEingabe smallint NULL,
    USER_MHDME varchar(255) NULL,
    USER_MHD int NULL,
    USER_MHDVorlage datetime NULL,
    USER_ChargennummerManuelleEingabe int NULL,
    USER_SeriennummerRegel int NULL,
    USER_SeriennummerManuelleEingabe smallint NULL,
    USER_SeriennummerMHDManuelleEingabe smallint NULL,
    USER_MengeArtColli smallint NULL,
    USER_ChargenProbeJePalette int NULL,
    USER_ChargenProbeJePaletteWdhTyp int NULL,
    USER_ChargenwechselJeFertigungsauftrag int NULL,
    USER_ChargenwechselNachDatumswechsel int NULL,
    USER_ChargenwechselNachMenge int NULL,
    USER_ChargenwechselNachMengeDiff int NULL,
    USER_ChargenwechselNachSchicht int NULL,
    USER_ChargenwechselNachZeit int NULL,
    USER_ChargenwechselNachZeitME varchar(255) NULL,
    USER_ChargenwechselWEFortsetzen int NULL,
    USER_PalettenetikettMitChargendialog int NULL,
    USER_ProbenetikettAnzahl int NULL,
    USER_ProbenetikettBericht varchar(255) NULL,
    USER_ProbenetikettDrucker varchar(255) NULL,
    USER_DruckAnalysezertifikat int NULL,
    USER_FAChargeOhneMHDWechsel smallint NULL,
    USER_HandelseinheitME varchar(255) NULL,
    USER_IstScannerMHDAutovergabe int NULL,
    USER_MehrproduktionZulaessig int NULL,
    USER_MitChargenAnalysenEK int NULL,
    USER_MitChargenAnalysenVK int NULL,
    USER_MitQSPruefung smallint NULL,
    USER_PAO int NULL,
    USER_PAOHinweis varchar(255) NULL,
    USER_PAOME varchar(255) NULL,
    USER_PalAssiAufteilungMengeManuell int NULL,
    USER_PickPlatzID int NULL,
    USER_PreisHandelseinheit1 decimal(21,8) NULL,
    USER_QSPruefungSperrgrund varchar(255) NULL,
    USER_VerweildauerEndverbraucher int NULL,
    USER_VerweildauerHersteller int NULL,
    USER_VerweildauerModus int NULL,
    USER_VerweildauerVerkaufsstelle int NULL,
    USER_VerweildauerZentrallager int NULL,
    USER_RetrogradBuchen smallint NULL,
    USER_ChargeXMLImport smallint NULL,
    USER_ChargeXMLExport smallint NULL,
    USER_XMLProductClass varchar(255) NULL,
    USER_XMLCorporateGroup varchar(255) NULL,
    USER_XMLProductSort varchar(255) NULL,
    USER_XMLPictureKey varchar(255) NULL,
    USER_XMLVideoKey varchar(255) NULL,
    USER_XMLMultiPictureKeys varchar(255) NULL,
    USER_XMLTierart varchar(255) NULL,
    USER_XMLTeilstueck varchar(255) NULL,
    USER_XMLTeilstueckTierart varchar(255) NULL,
    USER_XMLTeilstueckBezeichnung varchar(255) NULL,
    USER_PalettenetikettName varchar(255) NULL,
    USER_PalettenetikettDrucker varchar(255) NULL,
    USER_PalettenetikettAnzahl int NULL,
    USER_PalettenetikettName2 varchar(255) NULL,
    USER_PalettenetikettDrucker2 varchar(255) NULL,
    USER_PalettenetikettAnzahl2 int NULL,
    USER_PalettenetikettNameVk varchar(255) NULL,
    USER_PalettenetikettDruckerVk varchar(255) NULL,
    USER_PalettenetikettAnzahlVk int NULL,
    USER_VaterpalettenEtikettBericht varchar(255) NULL,
    USER_VaterpalettenEtikettDrucker varchar(255) NULL,
    USER_VaterpalettenEtikettAnzahl int NULL,
    USER_VaterpalettenEtikettLadungstraeger varchar(255) NULL,
    USER_NVENummernkreis varchar(255) NULL,
    USER_VPVKUmrechnung decimal(21,8) NULL,
    USER_UmrechnungPaletteVerbraucherVP decimal(21,8) NULL,
    USER_CUinVKME decimal(21,8) NULL,
    USER_UmrechnungHandelseinheit decimal(21,8) NULL,
    USER_UmrechnungVerbrauchereinheit float NULL,
    USER_MengeartHandelseinheit smallint NULL,
    USER_MengeartVerbrauchereinheit smallint NULL,
    USER_VerbraucherEinheitME varchar(255) NULL,
    USER_PaletteMengeIstAenderbar smallint NULL,
    USER_StckLage smallint NULL,
    USER_Lagen smallint NULL,
    USER_LageHoehe decimal(21,8) NULL,
    USER_ChargeSofortFreigeben smallint NULL,
    USER_ChargenSonderregel varchar(255) NULL,
    USER_ChargennummerPraefix varchar(255) NULL,
    USER_ChargennummerSuffix varchar(255) NULL,
    USER_MHDSonderregel varchar(255) NULL,
    USER_MHDaufTagImMonat smallint NULL,
    USER_MHDaufWochentag smallint NULL,
    USER_MHDmax int NULL,
    USER_PpsMaLagerplatzSetzen smallint NULL,
    USER_Nachlieferung smallint NULL,
    USER_AnnahmeschlussWochentag smallint NULL,
    USER_OCDate datetime NULL,
    USER_PpsTerminierungPufferzeitVor smallint NULL,
    USER_PpsTerminierungPufferzeitNach smallint NULL,
    USER_PpsWiederbeschaffungszeit smallint NULL,
    USER_PpsWiederbeschaffungszeitProMenge decimal(21,8) NULL,
    USER_PpsTerminierungsAnsatzWiederbeschaffungszeit smallint NULL,
    USER_SeriennummerSonderregel varchar(255) NULL,
    USER_SeriennummerPraefix varchar(255) NULL,
    USER_SeriennummerSuffix varchar(255) NULL,
    USER_SeriennummerSofortFreigeben smallint NULL,
    USER_IstSeriennummerOhneMHD smallint NULL,
    USER_SeriennummerMHDVorlage datetime NULL,
    USER_SeriennummerMHDME varchar(255) NULL,
    USER_SeriennummerMHD int NULL,
    USER_SeriennummerMHDMax int NULL,
    USER_SeriennummerMHDaufWochentag smallint NULL,
    USER_SeriennummerMHDaufTagImMonat smallint NULL,
    USER_SeriennummerMHDSonderregel varchar(255) NULL,
    USER_MitReservierungVK smallint NULL,
    USER_ErwDruckChargendokErforderlich smallint NULL,
    USER_Qualitaetssicherungszeit smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Artikelnummer)
)
GO
CREATE TABLE ELBELORArtikelVarianten (
    Artikelnummer varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    AuspraegungID int NOT NULL,
    EANNummer varchar(255) NULL,
    ABCKlasse varchar(255) NULL,
    Lagerbestand decimal(19,6) NULL,
    LagerbestandOhneDispo decimal(19,6) NULL,
    LagerbestandVerfuegbar decimal(19,6) NULL,
    Gewicht decimal(19,6) NULL,
    GewichtLME decimal(19,6) NULL,
    LetzterEK decimal(19,6) NULL,
    MittlererEK decimal(19,6) NULL,
    KalkulatorischerEK decimal(19,6) NULL,
    LetzterFEK decimal(19,6) NULL,
    HatZubehoer smallint NULL,
    EARMeldepflicht smallint NULL,
    EARRegNr varchar(255) NULL,
    EARMarke varchar(255) NULL,
    EARKategorie varchar(255) NULL,
    EARGeraeteart varchar(255) NULL,
    EARProduktgruppe varchar(255) NULL,
    EARGewicht decimal(19,6) NULL,
    FormelID varchar(255) NULL,
    Dispoformel smallint NULL,
    Dispofaktor decimal(19,6) NULL,
    Bestellmenge decimal(19,6) NULL,
    Bestellzeitpunkt int NULL,
    Meldebestand decimal(19,6) NULL,
    Hauptlieferant varchar(255) NULL,
    LetzterLieferant varchar(255) NULL,
    Wiederbeschaffungszeit smallint NULL,
    WSIstWebshopArtikel smallint NULL,
    WSIstVerkaufsArtikel smallint NULL,
    WSTerminVerkaufAb datetime NULL,
    WSIstSichtbar smallint NULL,
    WSIstNeu smallint NULL,
    WSTerminNeuBis datetime NULL,
    WSLagerAnzeige smallint NULL,
    WSZeigeHersteller smallint NULL,
    WSGuid varchar(255) NULL,
    WSIstGeaendert smallint NULL,
    WSIstHauptbildGeaendert smallint NULL,
    WSIstGalerieGeaendert smallint NULL,
    WSAktuellesHauptbild varchar(255) NULL,
    WSAktuelleGaleriebilder varchar(255) NULL,
    WSIstStandardvariante smallint NULL,
    WSTerminVerkaufBis datetime NULL,
    WSMindestbestellmenge decimal(19,6) NULL,
    WSStaffelung decimal(19,6) NULL,
    USER_GewichtBasisNetto decimal(21,8) NULL,
    USER_GewichtBasisBrutto decimal(21,8) NULL,
    USER_GewichtLMENetto decimal(21,8) NULL,
    USER_GewichtLMEBrutto decimal(21,8) NULL,
    USER_GewichtVKNetto decimal(21,8) NULL,
    USER_GewichtVKBrutto decimal(21,8) NULL,
    USER_GewichtVPNetto decimal(21,8) NULL,
    USER_GewichtVPBrutto decimal(21,8) NULL,
    USER_MengeVerfuegbarHeute decimal(21,8) NULL,
    USER_VerschiebungLieferterminDone datetime NULL,
    USER_Produktionsvorlaufzeit smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID)
)
GO
CREATE TABLE ELBELORArtikelStueckliste (
    Stueckliste varchar(255) NULL,
    Element varchar(255) NULL,
    Mandant smallint NULL,
    AuspraegungID int NULL,
    Menge decimal(19,6) NULL,
    Sortierung int NULL
)
GO
CREATE TABLE ELBELORArtikelBezeichnung (
    Artikelnummer varchar(255) NULL,
    Sprache varchar(255) NULL,
    Mandant smallint NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Dimensionstext varchar(255) NULL,
    Langtext varchar(max) NULL
)
GO
CREATE TABLE ELBELORChargen (
    Mandant smallint NOT NULL,
    Artikel varchar(255) NOT NULL,
    AuspraegungId int NOT NULL,
    Charge varchar(255) NOT NULL,
    Langtext varchar(max) NULL,
    Verfallsdatum datetime NULL,
    Timestamp rowversion NULL,
    abaFreigabeStatus smallint NULL,
    USER_ChargeExtern varchar(255) NULL,
    USER_ErstelltDatum datetime NULL,
    USER_Kostenstelle varchar(255) NULL,
    USER_Kostentraeger varchar(255) NULL,
    USER_EK decimal(19,6) NULL,
    USER_KostenArbeitsplatz decimal(19,6) NULL,
    USER_KostenArbeitsplatzGesamt decimal(19,6) NULL,
    USER_KostenArbeitsplatzLohn decimal(19,6) NULL,
    USER_KostenArbeitsplatzLohnGesamt decimal(19,6) NULL,
    USER_KostenMaterial decimal(19,6) NULL,
    USER_KostenMaterialGesamt decimal(19,6) NULL,
    USER_KostenKosten decimal(19,6) NULL,
    USER_KostenKostenGesamt decimal(19,6) NULL,
    USER_KostenFremdfertigung decimal(19,6) NULL,
    USER_KostenFremdfertigungGesamt decimal(19,6) NULL,
    USER_KostenStillStand decimal(19,6) NULL,
    USER_KostenStillStandGesamt decimal(19,6) NULL,
    USER_KostenStillStandLohn decimal(19,6) NULL,
    USER_KostenStillStandLohnGesamt decimal(19,6) NULL,
    USER_KostenVerschnitt decimal(19,6) NULL,
    USER_KostenVerschnittGesamt decimal(19,6) NULL,
    USER_KostenWerkzeug decimal(19,6) NULL,
    USER_KostenWerkzeugGesamt decimal(19,6) NULL,
    USER_KostenGesamt decimal(19,6) NULL,
    USER_Fertigungsmenge decimal(19,6) NULL,
    USER_ArbeitsplatzAnzahlStunden decimal(19,6) NULL,
    USER_ArbeitsplatzAnzahlStundenGesamt decimal(19,6) NULL,
    USER_StillstandAnzahlStunden decimal(19,6) NULL,
    USER_StillstandAnzahlStundenGesamt decimal(19,6) NULL,
    USER_PreisLager decimal(19,6) NULL,
    USER_PreisVK decimal(19,6) NULL,
    USER_PreisEK decimal(19,6) NULL,
    USER_PreisDifferenz decimal(19,6) NULL,
    USER_Zusatzkosten decimal(19,6) NULL,
    USER_ZusatzkostenGesamt decimal(19,6) NULL,
    USER_KostenManuell decimal(19,6) NULL,
    USER_KostenManuellGesamt decimal(19,6) NULL,
    USER_IstKostenGeaendert smallint NULL,
    USER_IstKostenManuell smallint NULL,
    USER_FaBelID int NULL,
    USER_IstFreigegeben smallint NULL,
    USER_MaschinenNr varchar(255) NULL,
    USER_SchichtID int NULL,
    USER_ChargeExternBemerkung varchar(255) NULL,
    USER_Freigabedatum datetime NULL,
    USER_FreigegebenVon varchar(255) NULL,
    USER_IstInaktiv smallint NULL,
    USER_Probenpalette varchar(255) NULL,
    USER_Schichtnummer int NULL,
    USER_Sperrgrund smallint NULL,
    USER_AuslieferterminHersteller datetime NULL,
    USER_AuslieferterminVerkaufsstelle datetime NULL,
    USER_AuslieferterminZentrallager datetime NULL,
    PRIMARY KEY (Mandant, Artikel, AuspraegungId, Charge)
)
GO
CREATE TABLE ELBELORLagerplaetze (
    PlatzID int NOT NULL,
    Mandant smallint NOT NULL,
    Lagerkennung varchar(255) NULL,
    Dimension1 int NULL,
    Dimension2 int NULL,
    Dimension3 int NULL,
    Dimensionsebene smallint NULL,
    Kurzbezeichnung varchar(255) NULL,
    Platzbezeichnung varchar(255) NULL,
    IstGesperrt smallint NULL,
    Hoehe decimal(19,6) NULL,
    Breite decimal(19,6) NULL,
    Laenge decimal(19,6) NULL,
    Volumen decimal(19,6) NULL,
    Tragkraft decimal(19,6) NULL,
    Status smallint NULL,
    Inventurmethode smallint NULL,
    IstGesperrtInventur smallint NULL,
    LetztesInventurUebernahmedatum datetime NULL,
    LetztesInventurZaehldatum datetime NULL,
    LetztesInventurjahr smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, PlatzID)
)
GO
CREATE TABLE ELBELORLagerorte (
    Lagerkennung varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    IstSperrlager smallint NULL,
    Lagertechnik varchar(255) NULL,
    IstDispoLager smallint NULL,
    IstFremdlager smallint NULL,
    IstKommissionslager smallint NULL,
    AnzahlDimension1 int NULL,
    AnzahlDimension2 int NULL,
    AnzahlDimension3 int NULL,
    AnzahlLagerplaetze int NULL,
    IstWELager smallint NULL,
    IstHauptWELager smallint NULL,
    IstWALager smallint NULL,
    IstHauptWALager smallint NULL,
    WarenflussKZ varchar(255) NULL,
    MitArtikelzuordnung smallint NULL,
    Einlagerungsregel varchar(255) NULL,
    Einlagerungsprioritaet smallint NULL,
    Auslagerungsregel varchar(255) NULL,
    Auslagerungsprioritaet smallint NULL,
    IstPlatzverwaltet smallint NULL,
    Memo varchar(255) NULL,
    Aktiv smallint NULL,
    USER_Standort varchar(255) NULL,
    USER_MdeKomBereich varchar(255) NULL,
    USER_MdeKomPrio int NULL,
    USER_IstProduktionslager smallint NULL,
    USER_ExportMitChargen smallint NULL,
    USER_ExportDateiname varchar(255) NULL,
    USER_ExportEMailEmpfaenger varchar(255) NULL,
    USER_ExportMengeMitNks smallint NULL,
    USER_VerfuegbarkeitTransportzeit int NULL,
    USER_BeruecksichtigungInVerfuegbarkeit smallint NULL,
    USER_HistLagerbestaendeSpeichern smallint NULL,
    USER_LagerModus smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Lagerkennung)
)
GO
CREATE TABLE ELBELORGruppen (
    Typ int NOT NULL,
    Gruppe varchar(255) NOT NULL,
    GruppeInt int NULL,
    Mandant smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    Tag varchar(255) NULL,
    Memo varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Typ, Gruppe)
)
GO
CREATE TABLE dalnoViaFreigabeStatusTracking (
    -- read in insert order by 109 ChargeData (latest tracking row of a batch; 090 table import)
    RecordId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    Charge varchar(255) NULL,
    FreigabeStatusNeu smallint NULL,
    StatusDatum datetime NULL,
    FreigabeStatus smallint NULL
)
GO
CREATE TABLE ELBELORVariantenAnzeigeTexte (
    Mandant smallint NOT NULL,
    AuspraegungID int NOT NULL,
    AuspraegungText varchar(255) NULL,
    Auspraegung1Text varchar(255) NULL,
    Auspraegung2Text varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, AuspraegungID)
)
GO
CREATE TABLE USysUserdefinedGroups (
    ID int NOT NULL,
    Property varchar(255) NULL,
    Bezeichnung varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (ID)
)
GO
CREATE TABLE ELBELORLagerplatzbestaende (
    Mandant smallint NOT NULL,
    BestandsID int NOT NULL,
    PlatzID int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL,
    Bestand decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BestandsID)
)
GO
CREATE TABLE ELBELORLagerplatzbestaendeSerienNr (
    Mandant smallint NOT NULL,
    BestandsID int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, BestandsID, Seriennummer)
)
GO
CREATE TABLE ELBELORSammelmappen (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Typ smallint NULL,
    Schluessel varchar(255) NULL,
    Mappe smallint NULL,
    Applikation varchar(255) NULL,
    Datum datetime NULL,
    Benutzer varchar(255) NULL,
    Titel varchar(255) NULL,
    Quelle varchar(255) NULL,
    Dokument varchar(255) NULL,
    Memo varchar(255) NULL,
    Optionen smallint NULL,
    Schluessel2 varchar(255) NULL
)
GO
CREATE TABLE KHKIVBelegePositionen (
    Mandant smallint NULL,
    ZaehllisteID int NULL,
    PlatzId int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Istbestand decimal(19,6) NULL
)
GO
CREATE TABLE ELBELORPpsRueckmeldungen (
    RueckmeldungID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    BelID int NULL,
    BelPosID int NULL,
    Typ smallint NULL,
    Menge decimal(19,6) NULL,
    USER_PauseStart datetime NULL,
    USER_PauseEnde datetime NULL,
    USER_Leistungsgrad decimal(19,6) NULL,
    USER_Arbeitsgang varchar(255) NULL
)
GO
CREATE TABLE ELBELORVKVorgaenge (
    Mandant smallint NOT NULL,
    VorID int NOT NULL,
    Matchcode varchar(255) NULL,
    Empfaenger varchar(255) NULL,
    GGErfuellt smallint NULL,
    Projektnummer varchar(255) NULL,
    Erstanlage datetime NULL,
    PRIMARY KEY (Mandant, VorID)
)
GO
CREATE TABLE ELBELORVKVorgaengePositionen (
    Mandant smallint NOT NULL,
    VorID int NULL,
    VorPosID int NOT NULL,
    GGErfuellt smallint NULL,
    PosType smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    GGBestellt decimal(19,6) NULL,
    GGGeliefert decimal(19,6) NULL,
    GGRetour decimal(19,6) NULL,
    GGBerechnet decimal(19,6) NULL,
    ReferenzBelIdBestellt int NULL,
    ReferenzBelPosIdBestellt int NULL,
    ReferenzBelPosStIdBestellt int NULL,
    PRIMARY KEY (Mandant, VorPosID)
)
GO
CREATE TABLE ELBELORVKBelegeVorgaenge (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    VorID int NOT NULL,
    PRIMARY KEY (Mandant, BelID, VorID)
)
GO
CREATE TABLE ELBELORVKBelege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Belegkennzeichen varchar(255) NULL,
    A1AdressNr int NULL,
    A1Anrede varchar(255) NULL,
    A1Name1 varchar(255) NULL,
    A1Name2 varchar(255) NULL,
    A1Zusatz varchar(255) NULL,
    A1Strasse varchar(255) NULL,
    A1PLZ varchar(255) NULL,
    A1Ort varchar(255) NULL,
    A1Land varchar(255) NULL,
    Versand varchar(255) NULL,
    Lieferbedingung varchar(255) NULL,
    FibuTan int NULL,
    USER_OCDate datetime NULL,
    USER_Fixtermin datetime NULL,
    USER_Bruttogewicht decimal(21,8) NULL,
    USER_Nettogewicht decimal(21,8) NULL,
    USER_AnzahlVersandeinheiten int NULL,
    USER_AnzahlVersandeinheitenDezimal decimal(21,8) NULL,
    USER_LadungstraegerJobID int NULL,
    USER_MdeKommissionierStatus smallint NULL,
    USER_Packfach varchar(255) NULL,
    USER_GelangenRueckerhalt smallint NULL,
    USER_MdeErfasser varchar(255) NULL,
    USER_VerfuegbarkeitWarnung varchar(255) NULL,
    USER_EDIFACTR varchar(255) NULL,
    A0Anrede varchar(255) NULL,
    A0Name1 varchar(255) NULL,
    A0Name2 varchar(255) NULL,
    A0Zusatz varchar(255) NULL,
    A0Strasse varchar(255) NULL,
    A0PLZ varchar(255) NULL,
    A0Ort varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO
CREATE TABLE ELBELORVKBelegePositionen (
    Mandant smallint NOT NULL,
    BelID int NULL,
    BelPosID int NOT NULL,
    VorPosID int NULL,
    USER_Fixtermin datetime NULL,
    USER_Fertigungvariante varchar(20) NULL,
    USER_OCDate datetime NULL,
    USER_Bruttogewicht decimal(21,8) NULL,
    USER_Nettogewicht decimal(21,8) NULL,
    USER_AnzahlVersandeinheiten int NULL,
    USER_AnzahlVersandeinheitenDezimal decimal(21,8) NULL,
    USER_PalettenLadungstraeger varchar(255) NULL,
    USER_ZusatzKostenGesamtEW decimal(19,6) NULL,
    USER_GesamtpreisInternEwFibu decimal(19,6) NULL,
    USER_PalettenLadungstraegerLange varchar(255) NULL,
    USER_Fertigungmenge decimal(21,8) NULL,
    USER_VerfuegbarkeitIstFehler smallint NULL,
    MittlererEK decimal(21,8) NOT NULL DEFAULT 0,
    Roherloes decimal(21,8) NULL,
    PRIMARY KEY (Mandant, BelPosID)
)
GO
CREATE TABLE ELBELORVKBelegarten (
    Kennzeichen varchar(255) NOT NULL,
    GGBestellt smallint NULL,
    GGBestelltWirkung smallint NULL,
    USER_ChargenpreisModus smallint NULL,
    USER_ChargenpreisBasisBelegart varchar(255) NULL,
    USER_MitEtikettierung smallint NULL,
    USER_MitEtikettierungRFID smallint NULL,
    USER_MitPostetikett smallint NULL,
    USER_IstKonditionenSortieren smallint NULL,
    USER_IstKonditionenDrucken smallint NULL,
    USER_MdeBelegFreigabeMengeModus smallint NULL,
    USER_MitLadungstraegerAuto smallint NULL,
    USER_PalettenExport smallint NULL,
    USER_TransporteinheitenExport smallint NULL,
    USER_PalettenEinlagerungsBelegarten varchar(255) NULL,
    USER_PruefeVerfuegbarkeitBelegBeforeSave smallint NULL,
    USER_PruefeVerfuegbarkeitBelegTransform smallint NULL,
    USER_PruefeVerfuegbarkeitPosEingabe smallint NULL,
    USER_PruefeAuslieferungAb smallint NULL,
    USER_VerfuegbarkeitAnzeigeFixtermin smallint NULL,
    USER_VerfuegbarkeitHinweistext smallint NULL,
    USER_VerfuegbarkeitVorbestellt smallint NULL,
    USER_MitPaletten smallint NULL,
    USER_MitKalkulationGewichte smallint NULL,
    USER_MitLadungstraeger smallint NULL,
    USER_ExportModus smallint NULL,
    USER_MitQSPruefProtokoll smallint NULL,
    USER_MitVersandeinheitenErfassung smallint NULL,
    USER_MitVersandeinheiten smallint NULL,
    USER_UebernahmeLieferterminAusVorbeleg smallint NULL,
    USER_UebernahmeWkzAusVorbeleg smallint NULL,
    USER_UebernahmeZuschlagVorbeleg smallint NULL,
    USER_ArtikelschnellerfassungQuelle smallint NULL,
    USER_ArtikelschnellerfassungZiel smallint NULL,
    USER_ZusatzkostenModus smallint NULL,
    USER_ZusatzkostenRueckstellungenModus smallint NULL,
    USER_ZusatzkostenWirkung smallint NULL,
    USER_UebernahmeZusatzkostenVorbeleg smallint NULL,
    USER_ChargenExport smallint NULL,
    USER_MdeUebernahmeBearbeiterZielbeleg smallint NULL,
    USER_MdeUebernahmeLieferterminZielbeleg smallint NULL,
    IstSammelbeleg smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Kennzeichen)
)
GO
CREATE TABLE ELBELOREKVorgaenge (
    Mandant smallint NOT NULL,
    VorID int NOT NULL,
    Matchcode varchar(255) NULL,
    Empfaenger varchar(255) NULL,
    GGErfuellt smallint NULL,
    Projektnummer varchar(255) NULL,
    Erstanlage datetime NULL,
    Wert decimal(21,8) NULL,
    WertEW decimal(21,8) NULL,
    WKz varchar(255) NULL,
    Aenderung datetime NULL,
    PRIMARY KEY (Mandant, VorID)
)
GO
CREATE TABLE ELBELOREKVorgaengePositionen (
    Mandant smallint NOT NULL,
    VorID int NULL,
    VorPosID int NOT NULL,
    GGErfuellt smallint NULL,
    PosType smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    GGBestellt decimal(19,6) NULL,
    GGGeliefert decimal(19,6) NULL,
    GGRetour decimal(19,6) NULL,
    GGBerechnet decimal(19,6) NULL,
    ReferenzBelIdBestellt int NULL,
    ReferenzBelPosIdBestellt int NULL,
    ReferenzBelPosStIdBestellt int NULL,
    PRIMARY KEY (Mandant, VorPosID)
)
GO
CREATE TABLE ELBELOREKBelegeVorgaenge (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    VorID int NOT NULL,
    PRIMARY KEY (Mandant, BelID, VorID)
)
GO
CREATE TABLE ELBELOREKBelege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Belegkennzeichen varchar(255) NULL,
    A1AdressNr int NULL,
    A1Anrede varchar(255) NULL,
    A1Name1 varchar(255) NULL,
    A1Name2 varchar(255) NULL,
    A1Zusatz varchar(255) NULL,
    A1Strasse varchar(255) NULL,
    A1PLZ varchar(255) NULL,
    A1Ort varchar(255) NULL,
    A1Land varchar(255) NULL,
    Versand varchar(255) NULL,
    Lieferbedingung varchar(255) NULL,
    A0AdressNr int NULL,
    Referenzzeichen varchar(255) NULL,
    Referenznummer varchar(255) NULL,
    USER_CharAnaLiefBewertungIgnore smallint NULL,
    USER_MdeKommissionierStatus smallint NULL,
    USER_MdeErfasser varchar(255) NULL,
    A0Anrede varchar(255) NULL,
    A0Name1 varchar(255) NULL,
    A0Name2 varchar(255) NULL,
    A0Zusatz varchar(255) NULL,
    A0Strasse varchar(255) NULL,
    A0PLZ varchar(255) NULL,
    A0Ort varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO
CREATE TABLE ELBELOREKBelegePositionen (
    Mandant smallint NOT NULL,
    BelID int NULL,
    BelPosID int NOT NULL,
    VorPosID int NULL,
    Chargenpflicht smallint NULL,
    Bezeichnung2 varchar(255) NULL,
    USER_UrsprungsID int NULL,
    USER_ZubehoerKennung smallint NULL,
    USER_ZubehoerID int NULL,
    USER_ZubehoerText varchar(255) NULL,
    USER_ZubehoerTextHTML varchar(255) NULL,
    USER_ZubehoerTextRTF varchar(255) NULL,
    USER_ZusatzKostenGesamtEW decimal(19,6) NULL,
    USER_GesamtpreisInternEwFibu decimal(19,6) NULL,
    [Index] int NULL,
    MengeBasiseinheit varchar(255) NULL,
    PRIMARY KEY (Mandant, BelPosID)
)
GO
CREATE TABLE ELBELOREKBelegarten (
    Kennzeichen varchar(255) NOT NULL,
    GGBestellt smallint NULL,
    GGBestelltWirkung smallint NULL,
    USER_MitEtikettierung smallint NULL,
    USER_MitEtikettierungRFID smallint NULL,
    USER_MitPostetikett smallint NULL,
    USER_MitPaletten smallint NULL,
    USER_MitChargenAnalysenKto smallint NULL,
    USER_AutoZubehoer smallint NULL,
    USER_ArtikelschnellerfassungQuelle smallint NULL,
    USER_ArtikelschnellerfassungZiel smallint NULL,
    USER_ZusatzkostenModus smallint NULL,
    USER_ZusatzkostenRueckstellungenModus smallint NULL,
    USER_ZusatzkostenWirkung smallint NULL,
    USER_UebernahmeZusatzkostenVorbeleg smallint NULL,
    USER_abaMdeIstVersandVK smallint NULL,
    USER_MdeUebernahmeBearbeiterZielbeleg smallint NULL,
    USER_MdeUebernahmeLieferterminZielbeleg smallint NULL,
    IstSammelbeleg smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Kennzeichen)
)
GO
CREATE TABLE KHKVKBelegeStuecklisten (
    Mandant smallint NOT NULL,
    BelID int NULL,
    BelPosStID int NOT NULL,
    VorPosStID int NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    MengeBasiseinheit varchar(255) NULL,
    MengeBasisNKS smallint NULL,
    Einzelpreis decimal(19,6) NULL,
    Gesamtpreis decimal(19,6) NULL,
    Preiseinheit int NULL,
    Referenz int NULL,
    Sortierung int NULL,
    StuecklistenTyp smallint NULL,
    PRIMARY KEY (Mandant, BelPosStID)
)
GO
CREATE TABLE dalnoViaSperrgruende (
    Artikelnummer varchar(255) NOT NULL,
    Charge varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    Sperrgrund int NOT NULL,
    Bezeichnung varchar(255) NULL,
    IstGesperrt smallint NULL,
    GesperrtBearbeiter varchar(255) NULL,
    GesperrtDatum datetime NULL,
    FreigabeBearbeiter varchar(255) NULL,
    FreigabeDatum datetime NULL,
    Massnahme varchar(255) NULL,
    Kommentar varchar(255) NULL,
    AuspraegungID int NOT NULL,
    PRIMARY KEY (Artikelnummer, Charge, Mandant, Sperrgrund, AuspraegungID)
)
GO
CREATE TABLE dalnoViaWareneinsatz (
    Artikelnummer varchar(255) NULL,
    Charge varchar(255) NULL,
    MachineID varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    WareneinsatzID int NOT NULL,
    WEArtikelnummer varchar(255) NULL,
    WECharge varchar(255) NULL,
    Bemerkungen varchar(255) NULL,
    Datum datetime NULL,
    StatusBearbeiter varchar(255) NULL,
    StatusDatum datetime NULL,
    FABelID int NULL,
    Arbeitsplatznummer varchar(255) NULL,
    PRIMARY KEY (MachineID, Mandant, WareneinsatzID)
)
GO
CREATE TABLE dalnoViaWareneinsatzPal (
    MachineID varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    WareneinsatzID int NOT NULL,
    Versandeinheit bigint NOT NULL,
    Belegjahr smallint NOT NULL,
    Datum datetime NULL,
    PRIMARY KEY (MachineID, Mandant, WareneinsatzID, Versandeinheit, Belegjahr)
)
GO
CREATE TABLE ELBELORAdressen (
    Adresse int NOT NULL,
    Mandant smallint NOT NULL,
    Kategorie smallint NULL,
    Anrede varchar(255) NULL,
    Name1 varchar(255) NULL,
    Name2 varchar(255) NULL,
    LieferZusatz varchar(255) NULL,
    LieferStrasse varchar(255) NULL,
    LieferPLZ varchar(255) NULL,
    LieferOrt varchar(255) NULL,
    LieferLand varchar(255) NULL,
    Mobilfunk varchar(255) NULL,
    Ansprache varchar(255) NULL,
    USER_EmpfaengerExtern varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Adresse, Mandant)
)
GO
CREATE TABLE ELBELORArtikelLieferant (
    Mandant smallint NOT NULL,
    Lieferant varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Bestellnummer varchar(255) NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Mindestbestellmenge decimal(21,8) NULL,
    Einkaufsmengeneinheit varchar(255) NULL,
    MengenberechnungEK varchar(255) NULL,
    DezimalstellenEK smallint NULL,
    UmrechnungsfaktorEK decimal(21,8) NULL,
    UmrechnungsfaktorVPEK decimal(21,8) NULL,
    PreiseinheitEK smallint NULL,
    Wiederbeschaffungszeit smallint NULL,
    Einzelpreis decimal(21,8) NULL,
    Rabattsatz decimal(21,8) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Lieferant, AuspraegungID, Artikelnummer)
)
GO
CREATE TABLE ELBELORKontokorrent (
    Kto varchar(255) NOT NULL,
    KtoArt varchar(255) NULL,
    Mandant smallint NOT NULL,
    Matchcode varchar(255) NULL,
    Adresse int NULL,
    Gruppe varchar(255) NULL,
    Vertreter varchar(255) NULL,
    Rechnungsempfaenger varchar(255) NULL,
    IstGesperrt smallint NULL,
    Preisliste int NULL,
    Rabattliste int NULL,
    Aktiv smallint NULL,
    USER_MdeMemo varchar(max) NULL,
    USER_MitPostetikett smallint NULL,
    USER_SupplierCode varchar(255) NULL,
    USER_SpracheRessListe varchar(10) NULL,
    USER_AnlieferungTage smallint NULL,
    USER_Nachlieferung smallint NULL,
    USER_MitVerfuegbarkeitAnzeigeFixtermin smallint NULL,
    USER_Teilmengenlieferung smallint NULL,
    USER_LieferungChargenrein smallint NULL,
    USER_CharAnaLiefBewertung varchar(1) NULL,
    USER_CharAnaLiefBewertungAbDatum datetime NULL,
    USER_DruckAnalysezertifikat smallint NULL,
    USER_CheckFreigabeStatusChFuerStatusOP smallint NULL,
    USER_MitReservierung smallint NULL,
    USER_UebernahmeZuschlagVorbeleg smallint NULL,
    USER_Crossdocking varchar(255) NULL,
    USER_LieferantenNR varchar(255) NULL,
    USER_Verbandskonto varchar(255) NULL,
    USER_PdfExport smallint NULL,
    USER_PalEtikettVkDrucken varchar(255) NULL,
    Versand varchar(255) NULL,
    Lieferbedingung varchar(255) NULL,
    Kreditlimit decimal(21,8) NULL,
    KostenStelle varchar(255) NULL,
    KostenTraeger varchar(255) NULL,
    Referenznummer varchar(255) NULL,
    Wkz varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Kto, Mandant)
)
GO
CREATE TABLE ELBELORPpsArbeitsgaenge (
    Arbeitsgangnummer varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Memo varchar(max) NULL,
    Dimensionstext varchar(255) NULL,
    Ruestzeittext varchar(255) NULL,
    Ruestzeit decimal(21,8) NULL,
    Stueckzeittext varchar(255) NULL,
    Stueckzeit decimal(21,8) NULL,
    Umrechnungsfaktor decimal(21,8) NULL,
    TransportzeitFremdText varchar(255) NULL,
    TransportzeitFremd decimal(21,8) NULL,
    StueckzeitFremdText varchar(255) NULL,
    StueckzeitFremd decimal(21,8) NULL,
    Lieferant varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    Planzeit decimal(21,8) NULL,
    Planzeittext varchar(255) NULL,
    Arbeitsplatznummer varchar(255) NULL,
    Pufferzeit decimal(21,8) NULL,
    Pufferzeittext varchar(255) NULL,
    Ueberlappungzeittext varchar(255) NULL,
    Ueberlappungzeit decimal(21,8) NULL,
    Ueberlappungmenge decimal(21,8) NULL,
    Ueberlappungtyp varchar(255) NULL,
    Ueberlappungprozent decimal(21,8) NULL,
    AusfuehrungsArt varchar(255) NULL,
    DefaultRessourceTyp smallint NULL,
    DefaultRessourceNummer varchar(255) NULL,
    Aktiv smallint NULL,
    PRIMARY KEY (Arbeitsgangnummer, Mandant)
)
GO
CREATE TABLE ELBELORPpsArbeitsplaetze (
    Arbeitsplatznummer varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Aktiv smallint NULL,
    Zusatzkosten decimal(21,8) NULL,
    USER_Verpackungslinie varchar(255) NULL,
    USER_IstAnzeigeGrobplanZulaessig smallint NULL,
    USER_Kapazitaet decimal(21,8) NULL,
    USER_DruckerVEEtikettierung varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Arbeitsplatznummer, Mandant)
)
GO
CREATE TABLE ELBELORPpsArtikelSplit (
    ArtikelnummerQuelle varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    AuspraegungIDQuelle int NOT NULL,
    SplitIndex smallint NOT NULL,
    ArtikelnummerSplit varchar(255) NULL,
    AuspraegungIDSplit int NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (ArtikelnummerQuelle, Mandant, AuspraegungIDQuelle, SplitIndex)
)
GO
CREATE TABLE ELBELORPpsFaBelege (
    BelID int NOT NULL,
    Mandant smallint NOT NULL,
    StrukturID int NULL,
    Belegjahr smallint NULL,
    Belegnummer int NULL,
    Artikelnummer varchar(255) NULL,
    Variante varchar(255) NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Memo varchar(max) NULL,
    Zeichnungsnummer varchar(255) NULL,
    Terminierung smallint NULL,
    Sollmenge decimal(21,8) NULL,
    Fertigungmenge decimal(21,8) NULL,
    Bestellmenge decimal(21,8) NULL,
    Istmenge decimal(21,8) NULL,
    Sollstarttermin datetime NULL,
    Iststarttermin datetime NULL,
    Sollendtermin datetime NULL,
    Istendtermin datetime NULL,
    VerursacherTyp smallint NULL,
    IstEingelastet smallint NULL,
    IstBegonnen smallint NULL,
    IstBeendet smallint NULL,
    AenderungsIndex smallint NULL,
    IstGedruckt smallint NULL,
    AusfuehrungsArt varchar(255) NULL,
    IstEinlastungTermin datetime NULL,
    IstBestelltTermin datetime NULL,
    IstGeliefertTermin datetime NULL,
    AuspraegungID int NULL,
    PlatzID int NULL,
    DimText varchar(255) NULL,
    Zusatztext varchar(255) NULL,
    Fertigungsart varchar(255) NULL,
    Projekt varchar(255) NULL,
    Kostentraeger varchar(255) NULL,
    Kostenstelle varchar(255) NULL,
    IstGesperrt smallint NULL,
    KapBelegungPruefen smallint NULL,
    IstCadFreigegeben smallint NULL,
    PKonfigID varchar(255) NULL,
    IstReaktiviert smallint NULL,
    PKonfigPosID int NULL,
    Sprache varchar(255) NULL,
    Aktiv smallint NULL,
    AngelegtVon varchar(255) NULL,
    AngelegtAm datetime NULL,
    GeaendertVon varchar(255) NULL,
    GeaendertAm datetime NULL,
    ArchiviertVon varchar(255) NULL,
    ArchiviertAm datetime NULL,
    USER_ChargePalVorlage varchar(255) NULL,
    USER_IstMengeGesamtFM decimal(21,8) NULL,
    USER_Sperrstatus smallint NULL,
    USER_FertigungsmengeAlt decimal(21,8) NULL,
    USER_SollendterminInklPuffer datetime NULL,
    USER_SollstartterminInklPuffer datetime NULL,
    USER_Reihenfolge int NULL,
    USER_FALetztesMHD datetime NULL,
    USER_StatusVEEtikettierung smallint NULL,
    USER_ArbeitsplatzVEEtikettierung varchar(255) NULL,
    USER_DruckerVEEtikettierung varchar(255) NULL,
    USER_MengeHandelseinheitVEEtikettierung decimal(21,8) NULL,
    USER_Disponent varchar(255) NULL,
    USER_MDEAutoAnalgeDatum datetime NULL,
    USER_MDEAutoAnlageCharge varchar(255) NULL,
    USER_MDEAutoAnlageVerfallsdatum datetime NULL,
    USER_SourceBelID int NULL,
    USER_IstVerfuegbarkeitBedarfsdecker smallint NULL,
    PRIMARY KEY (BelID, Mandant)
)
GO
CREATE TABLE ELBELORPpsFaBelegeAGPositionen (
    BelAGPosID int NOT NULL,
    Mandant smallint NOT NULL,
    BelID int NULL,
    BelPosID int NULL,
    Position smallint NULL,
    BelIDNachfolger int NULL,
    RessourceTypAG smallint NULL,
    RessourceNummerAg varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Dimensionstext varchar(255) NULL,
    Kapgruppennummer varchar(255) NULL,
    Kapgruppenname varchar(255) NULL,
    Menge decimal(21,8) NULL,
    MengeNKS int NULL,
    MengeBerechnung varchar(255) NULL,
    MengeDimensionen varchar(255) NULL,
    Umrechnungsfaktor decimal(21,8) NULL,
    IstEinmalmenge smallint NULL,
    Leistungsgrad decimal(21,8) NULL,
    Prozentanteil decimal(21,8) NULL,
    Ueberlappungzeittext varchar(255) NULL,
    Ueberlappungzeit decimal(21,8) NULL,
    Ueberlappungmenge decimal(21,8) NULL,
    Preis decimal(21,8) NULL,
    Lagermengeneinheit varchar(255) NULL,
    Sollmenge decimal(21,8) NULL,
    Fertigungmenge decimal(21,8) NULL,
    Istmenge decimal(21,8) NULL,
    Sollstarttermin datetime NULL,
    Iststarttermin datetime NULL,
    Sollendtermin datetime NULL,
    Istendtermin datetime NULL,
    Status smallint NULL,
    AenderungsIndex smallint NULL,
    Aenderungskennzeichen varchar(255) NULL,
    SollArbeitsplatzkostenRuesten decimal(21,8) NULL,
    SollArbeitsplatzkostenBetrieb decimal(21,8) NULL,
    SollLohnkostenRuesten decimal(21,8) NULL,
    SollLohnkostenBetrieb decimal(21,8) NULL,
    SollEinzelpreis decimal(21,8) NULL,
    WKz varchar(255) NULL,
    Bestellmenge decimal(21,8) NULL,
    AusfuehrungsArt varchar(255) NULL,
    IstEinlastungTermin datetime NULL,
    IstBestelltTermin datetime NULL,
    IstGeliefertTermin datetime NULL,
    IstArbeitsplatzkostenRuesten decimal(21,8) NULL,
    IstArbeitsplatzkostenBetrieb decimal(21,8) NULL,
    IstLohnkostenRuesten decimal(21,8) NULL,
    IstLohnkostenBetrieb decimal(21,8) NULL,
    IstGesamtpreis decimal(21,8) NULL,
    Lieferausgangsmenge decimal(21,8) NULL,
    AusfuehrungsArtAG varchar(255) NULL,
    BelPosIDRessourcenliste int NULL,
    Materialteileart varchar(255) NULL,
    IstCadFixPos smallint NULL,
    PositionCAD varchar(255) NULL,
    Schwundart varchar(255) NULL,
    Schwund decimal(21,8) NULL,
    Wartezeittext varchar(255) NULL,
    Wartezeit decimal(21,8) NULL,
    IstManuell smallint NULL,
    IstFixZuordnung smallint NULL,
    Sollruestzeit decimal(21,8) NULL,
    BelegungDauer decimal(21,8) NULL,
    PRIMARY KEY (BelAGPosID, Mandant)
)
GO
CREATE TABLE ELBELORPpsFaBelegePositionen (
    BelPosID int NOT NULL,
    BelID int NOT NULL,
    Mandant smallint NOT NULL,
    Position smallint NULL,
    BelIDNachfolger int NULL,
    RessourceTyp varchar(255) NULL,
    RessourceNummer varchar(255) NULL,
    ArbeitsgangNummer varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Dimensionstext varchar(255) NULL,
    Menge decimal(21,8) NULL,
    MengeNKS int NULL,
    MengeBerechnung varchar(255) NULL,
    MengeDimensionen varchar(255) NULL,
    Umrechnungsfaktor decimal(21,8) NULL,
    IstEinmalmenge smallint NULL,
    Ruestzeittext varchar(255) NULL,
    Ruestzeit decimal(21,8) NULL,
    Stueckzeittext varchar(255) NULL,
    Stueckzeit decimal(21,8) NULL,
    Pufferzeittext varchar(255) NULL,
    Pufferzeit decimal(21,8) NULL,
    Ueberlappungzeittext varchar(255) NULL,
    Ueberlappungzeit decimal(21,8) NULL,
    Ueberlappungmenge decimal(21,8) NULL,
    Preis decimal(21,8) NULL,
    Lagermengeneinheit varchar(255) NULL,
    Sollmenge decimal(21,8) NULL,
    Fertigungmenge decimal(21,8) NULL,
    Istmenge decimal(21,8) NULL,
    Sollstarttermin datetime NULL,
    Iststarttermin datetime NULL,
    Sollendtermin datetime NULL,
    Istendtermin datetime NULL,
    IstFixtermin smallint NULL,
    SollRuestzeit decimal(21,8) NULL,
    IstRuestzeit decimal(21,8) NULL,
    SollStueckzeit decimal(21,8) NULL,
    IstStueckzeit decimal(21,8) NULL,
    Status smallint NULL,
    AenderungsIndex smallint NULL,
    Aenderungskennzeichen varchar(255) NULL,
    SollArbeitsplatzkostenRuesten decimal(21,8) NULL,
    SollArbeitsplatzkostenBetrieb decimal(21,8) NULL,
    SollLohnkostenRuesten decimal(21,8) NULL,
    SollLohnkostenBetrieb decimal(21,8) NULL,
    SollEinzelpreis decimal(21,8) NULL,
    WKz varchar(255) NULL,
    Bestellmenge decimal(21,8) NULL,
    AusfuehrungsArt varchar(255) NULL,
    IstEinlastungTermin datetime NULL,
    IstBestelltTermin datetime NULL,
    IstGeliefertTermin datetime NULL,
    IstArbeitsplatzkostenRuesten decimal(21,8) NULL,
    IstArbeitsplatzkostenBetrieb decimal(21,8) NULL,
    IstLohnkostenRuesten decimal(21,8) NULL,
    IstLohnkostenBetrieb decimal(21,8) NULL,
    IstGesamtpreis decimal(21,8) NULL,
    PositionExtern int NULL,
    PositionExternPraefix varchar(255) NULL,
    PositionExternSuffix varchar(255) NULL,
    Lieferausgangsmenge decimal(21,8) NULL,
    Transportzeittext varchar(255) NULL,
    Transportzeit decimal(21,8) NULL,
    AusfuehrungsArtAG varchar(255) NULL,
    AuspraegungID int NULL,
    PlatzID int NULL,
    BelPosIDRessourcenliste int NULL,
    Materialteileart varchar(255) NULL,
    Schwundart varchar(255) NULL,
    Schwund decimal(21,8) NULL,
    IstCadFixPos smallint NULL,
    Planzeit decimal(21,8) NULL,
    Ueberlappungtyp varchar(255) NULL,
    Ueberlappungprozent decimal(21,8) NULL,
    Bedarfstermin datetime NULL,
    Planzeittext varchar(255) NULL,
    PositionCAD varchar(255) NULL,
    BelPosIdAP int NULL,
    RessourcenummerAP varchar(255) NULL,
    Anzahl int NULL,
    FormelID varchar(255) NULL,
    DIM1 decimal(21,8) NULL,
    DIM2 decimal(21,8) NULL,
    DIM3 decimal(21,8) NULL,
    Projektlager int NULL,
    Fremdfertiger varchar(255) NULL,
    Leistungsgrad decimal(21,8) NULL,
    BdeTerminalId varchar(255) NULL,
    BdeMitarbeiter varchar(255) NULL,
    PKonfigPosID int NULL,
    RessourceTypAg smallint NULL,
    RessourceNummerAg varchar(255) NULL,
    PositionExternAnzeige varchar(255) NULL,
    KapazAnzahlMax smallint NULL,
    MindestmengeAG decimal(21,8) NULL,
    Aktiv smallint NULL,
    USER_IstPackstueck smallint NULL,
    USER_IstPackstueckMdeFreigabe smallint NULL,
    USER_RetrogradSollMengeAlt decimal(21,8) NULL,
    USER_RetrogradFertMengeAlt decimal(21,8) NULL,
    USER_RetrogradMengeAlt decimal(21,8) NULL,
    USER_MitUnterAuftragZusammenfassen smallint NULL,
    USER_DruckerVEEtikettierung varchar(255) NULL,
    USER_UebernahmeChargeInFertigartikel smallint NULL,
    USER_UebernahmeSeriennummerInFertigartikel smallint NULL,
    PRIMARY KEY (BelPosID, BelID, Mandant)
)
GO
CREATE TABLE ELBELORPpsStillstandsbegruendungen (
    Stillstandnummer varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    IstMitarbeiter smallint NULL,
    IstNachkalkulation smallint NULL,
    IstLohnkosten smallint NULL,
    IstArbeitsplatzkosten smallint NULL,
    IstZusatzkosten smallint NULL,
    Kostenart smallint NULL,
    Memo varchar(max) NULL,
    PelriroVerbuchungsart int NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Stillstandnummer, Mandant)
)
GO
CREATE TABLE KHKIVBelege (
    Zaehlliste varchar(255) NULL,
    Jahr smallint NOT NULL,
    Mandant smallint NOT NULL,
    Zaehldatum datetime NULL,
    IstVerbucht smallint NULL,
    ZaehllisteID int NOT NULL,
    Erfassungsdatum datetime NULL,
    Buchungsdatum datetime NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Jahr, Mandant, ZaehllisteID)
)
GO
-- The ERP names some tables KHK* and ELBELOR*: the KHK* names are views on the same tables.
GO
CREATE VIEW KHKMandanten AS SELECT * FROM ELBELORMandanten
GO
CREATE VIEW KHKArtikel AS SELECT * FROM ELBELORArtikel
GO
CREATE VIEW KHKVKBelege AS SELECT * FROM ELBELORVKBelege
GO
CREATE VIEW KHKVKBelegarten AS SELECT * FROM ELBELORVKBelegarten
GO
CREATE VIEW KHKEKVorgaenge AS SELECT * FROM ELBELOREKVorgaenge
GO
-- 003 belnetor.Disposition, 001 belnetor.AbsatzplanKI, 005 (disposition task)
GO
CREATE TABLE ELBELORDispoArtikel (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    BelPosID int NOT NULL,
    VorPosID int NULL,
    Type smallint NOT NULL,
    Liefertermin datetime NULL,
    Lieferwoche int NULL,
    Menge decimal(19,6) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, BelPosID, Type)
)
GO
CREATE TABLE ELBELORArtikelgruppen (
    Mandant smallint NOT NULL,
    Hauptartikelgruppe varchar(255) NOT NULL,
    VaterArtikelgruppe varchar(255) NOT NULL,
    Artikelgruppe varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Artikelgruppe)
)
GO
CREATE TABLE ELBELORArtikelplanung (
    Mandant smallint NOT NULL,
    PlanID int NOT NULL,
    Plannummer varchar(255) NULL,
    Planart smallint NULL,
    PlanungStart datetime NULL,
    PlanungEnde datetime NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, PlanID)
)
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Artikelnummer varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD AuspraegungID int NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Hauptartikelgruppe varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Vaterartikelgruppe varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Artikelgruppe varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD MengeBasis decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Liefertermin datetime NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_Aktion smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD StatistikWirkungUmsatz smallint NULL
GO
CREATE VIEW KHKVKBelegePositionen AS SELECT * FROM ELBELORVKBelegePositionen
GO
-- 010 (belnetor.Mde)
CREATE TABLE USysSetup (
    Tree varchar(255) NOT NULL,
    Token varchar(255) NOT NULL,
    Property varchar(255) NOT NULL,
    [Value] varchar(max) NULL,
    PRIMARY KEY (Tree, Token, Property)
)
GO
-- 024, 025, 027 (RENROZO batches and serial numbers): batch TANs, special releases, feedback batches/serials, release tracking columns
GO
CREATE TABLE dalnoViaTan (
    Mandant smallint NOT NULL,
    [Key] varchar(255) NOT NULL,
    Tan int NOT NULL,
    PRIMARY KEY (Mandant, [Key])
)
GO
CREATE TABLE dalnoViaSonderfreigaben (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Sonderfreigabe int NOT NULL,
    Bezeichnung varchar(255) NULL,
    FreigabeBearbeiter varchar(255) NULL,
    FreigabeDatum datetime NULL,
    Aktiv smallint NULL,
    StatusDatum datetime NULL,
    StatusBearbeiter varchar(255) NULL,
    PRIMARY KEY (Mandant, Artikelnummer, AuspraegungID, Charge, Sonderfreigabe)
)
GO
CREATE TABLE ELBELORPpsRueckmeldungenChargen (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(19,6) NULL,
    PRIMARY KEY (Mandant, RueckmeldungID, Charge)
)
GO
CREATE TABLE ELBELORPpsRueckmeldungenSerienNr (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    PRIMARY KEY (Mandant, RueckmeldungID, Seriennummer)
)
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD DatumZeitStart datetime NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Meldung varchar(255) NULL
GO
ALTER TABLE dalnoViaFreigabeStatusTracking ADD Kommentar varchar(255) NULL
GO
ALTER TABLE dalnoViaFreigabeStatusTracking ADD MitPaletten smallint NULL
GO
ALTER TABLE dalnoViaFreigabeStatusTracking ADD NurPalettenInBestand smallint NULL
GO
ALTER TABLE dalnoViaFreigabeStatusTracking ADD Rekursiv smallint NULL
GO
ALTER TABLE dalnoViaFreigabeStatusTracking ADD StatusBenutzer varchar(255) NULL
GO
ALTER TABLE dalnoViaFreigabeStatusTracking ADD Benutzer varchar(255) NULL
GO
ALTER TABLE dalnoViaFreigabeStatusTracking ADD Grund int NULL
GO
ALTER TABLE dalnoViaFreigabeStatusTracking ADD GrundBezeichnung varchar(255) NULL
GO
ALTER TABLE dalnoViaFreigabeStatusTracking ADD Massnahme varchar(255) NULL
GO
-- 025: batch analyses
GO
CREATE TABLE dalnoViaAnalysen (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL,
    AnalysenReferenz varchar(255) NULL,
    AnalysenReferenzBezeichnung varchar(255) NULL,
    MerkmalID int NULL,
    Bezeichnung varchar(255) NULL,
    MerkmalGruppe int NULL,
    Testmethode varchar(255) NULL,
    Bemerkungen varchar(255) NULL,
    Bearbeiter varchar(255) NULL,
    Datum datetime NULL,
    StatusBearbeiter varchar(255) NULL,
    StatusDatum datetime NULL,
    AnalysenID int NOT NULL,
    ProbenPalette varchar(255) NULL,
    ProbenQuelle varchar(255) NULL,
    IstwertNum decimal(21,8) NULL,
    SollwertNum decimal(21,8) NULL,
    ToleranzAbsolutMinNum decimal(21,8) NULL,
    ToleranzAbsolutMaxNum decimal(21,8) NULL,
    IstwertText varchar(255) NULL,
    SollwertText varchar(255) NULL,
    ToleranzAbsolutMinText varchar(255) NULL,
    ToleranzAbsolutMaxText varchar(255) NULL,
    IstwertDate datetime NULL,
    SollwertDate datetime NULL,
    ToleranzAbsolutMinDate datetime NULL,
    ToleranzAbsolutMaxDate datetime NULL,
    Bewertung decimal(21,8) NULL,
    WiederholungsID int NULL,
    WiederholungsTyp varchar(255) NULL,
    UrsprungsAnalysenID int NULL,
    UrsprungsAnalysenText varchar(255) NULL,
    ReferenceAnalysenID int NULL,
    IstwertOperator varchar(255) NULL,
    IstAusserToleranz smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, AnalysenID)
)
GO
-- 031 belnetor.Sage100.Integration.Dms: the DMS archive (configurations, documents, type mappings) and document links.
GO
CREATE TABLE USysDMSArchiveConfiguration (
    ArchiveConfigurationID int NOT NULL PRIMARY KEY,
    Bezeichnung varchar(255) NULL,
    DmsID varchar(50) NULL,
    DocumentInboxDirectory varchar(500) NULL,
    ArchiveDirectory varchar(500) NULL,
    UserName varchar(128) NULL,
    Password varchar(128) NULL
)
GO
CREATE TABLE USysDMSDocuments (
    DMSDocumentId varchar(50) NOT NULL PRIMARY KEY,
    DmsID varchar(50) NULL,
    ArchiveConfigurationID int NOT NULL,
    RegistrationId varchar(50) NULL,
    DocumentType varchar(255) NULL,
    Title varchar(255) NULL,
    Parameters varchar(4000) NULL,
    DocumentKey varchar(255) NULL,
    SourceFile varchar(500) NULL,
    FileName varchar(500) NULL,
    UserName varchar(128) NULL,
    Created datetime NULL
)
GO
CREATE TABLE USysDMSDocumentTypeMapping (
    ArchiveConfigurationID int NOT NULL,
    ErpDocumentType varchar(255) NOT NULL,
    MappedDocumentType varchar(255) NULL,
    UseIndexRecordSource int NULL,
    PRIMARY KEY (ArchiveConfigurationID, ErpDocumentType)
)
GO
CREATE TABLE ELBELORDmsDocumentLink (
    Source int NOT NULL,
    Mandant smallint NOT NULL,
    IntKey1 int NOT NULL,
    IntKey2 int NULL,
    IntKey3 int NULL,
    VarCharKey1 varchar(255) NULL,
    VarCharKey2 varchar(255) NULL,
    VarCharKey3 varchar(255) NULL,
    DMSDocumentId varchar(50) NULL,
    IsPrintedDocument int NULL,
    DmsID varchar(50) NULL
)
GO
-- 030 belnetor.Sage100.Integration.Telrirel: sales/purchase documents (head, positions, types, processes), accounting
-- open items (KHKOP*), disposition stack and lines, document texts; the KHK* names of the document tables as views.
ALTER TABLE ELBELORVKBelege ADD Belegnummer int NULL
GO
ALTER TABLE ELBELORVKBelege ADD Belegdatum datetime NULL
GO
ALTER TABLE ELBELORVKBelege ADD Belegjahr smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD Periode int NULL
GO
ALTER TABLE ELBELORVKBelege ADD Belegart smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD A0Empfaenger varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD VorID int NULL
GO
ALTER TABLE ELBELORVKBelege ADD ReferenzBelID int NULL
GO
ALTER TABLE ELBELORVKBelege ADD Bearbeiter varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD Liefertermin datetime NULL
GO
ALTER TABLE ELBELORVKBelege ADD Bruttobetrag decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelege ADD WKz varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD SaveStatus smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD RabattAbsolut1 smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD RabattAbsolut2 smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD RabattAbsolut3 smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD Rabattbetrag1 decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelege ADD Rabattbetrag2 decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelege ADD Rabattbetrag3 decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelege ADD Interessent smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD Kommissionierungsfreigabe smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD A0EinmalkundeAdrNr int NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Position varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Positionstyp smallint NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Bezeichnung1 varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Mengeneinheit varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Menge decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Einzelpreis decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Gesamtpreis decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD ReferenzBelPosID int NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD IstErledigt smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD Bezeichnung varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD Nummernkreis varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD Projekt smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD GG smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD GGGeliefert smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD GGGeliefertWirkung smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD GGBerechnet smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD GGBerechnetWirkung smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD GGRetour smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD GGRetourWirkung smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD GGKommissionGeliefert smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD Lagerbuchung smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD FibuUebergabe smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD AnzeigeIndex smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD Belegnummer int NULL
GO
ALTER TABLE ELBELOREKBelege ADD Belegdatum datetime NULL
GO
ALTER TABLE ELBELOREKBelege ADD Belegjahr smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD Periode int NULL
GO
ALTER TABLE ELBELOREKBelege ADD Belegart smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD A0Empfaenger varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelege ADD VorID int NULL
GO
ALTER TABLE ELBELOREKBelege ADD ReferenzBelID int NULL
GO
ALTER TABLE ELBELOREKBelege ADD Bearbeiter varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelege ADD Liefertermin datetime NULL
GO
ALTER TABLE ELBELOREKBelege ADD Bruttobetrag decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelege ADD WKz varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelege ADD SaveStatus smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD RabattAbsolut1 smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD RabattAbsolut2 smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD RabattAbsolut3 smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD Rabattbetrag1 decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelege ADD Rabattbetrag2 decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelege ADD Rabattbetrag3 decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Position varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Positionstyp smallint NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Artikelnummer varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD AuspraegungID int NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Bezeichnung1 varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Mengeneinheit varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Menge decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD MengeBasis decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Einzelpreis decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Gesamtpreis decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD ReferenzBelPosID int NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Liefertermin datetime NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD IstErledigt smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD Bezeichnung varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD Nummernkreis varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD Projekt smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD GG smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD GGGeliefert smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD GGGeliefertWirkung smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD GGBerechnet smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD GGBerechnetWirkung smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD GGRetour smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD GGRetourWirkung smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD GGKommissionGeliefert smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD Lagerbuchung smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD FibuUebergabe smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD AnzeigeIndex smallint NULL
GO
CREATE TABLE KHKOPHauptsatz (
    Mandant smallint NOT NULL,
    TAN int NOT NULL,
    Kto varchar(255) NULL,
    Adresse int NULL,
    Belegnummer varchar(255) NULL,
    Betrag decimal(21,8) NULL,
    PRIMARY KEY (Mandant, TAN)
)
GO
CREATE TABLE KHKOPNebensatz (
    Mandant smallint NOT NULL,
    Tan int NOT NULL,
    Periode int NULL,
    Betrag decimal(21,8) NULL,
    PRIMARY KEY (Mandant, Tan)
)
GO
CREATE TABLE ELBELORDispoStapel (
    Mandant smallint NOT NULL,
    Stapelkennung varchar(255) NOT NULL,
    Stapeltyp smallint NULL,
    Dispotermin datetime NULL,
    Dispowoche int NULL,
    Bestelltermin datetime NULL,
    Bestellwoche int NULL,
    Gebindefaktor smallint NULL,
    Mindestbestellmenge smallint NULL,
    PRIMARY KEY (Mandant, Stapelkennung)
)
GO
CREATE TABLE ELBELORDispoStapelPositionen (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Stapelkennung varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Lieferant varchar(255) NULL,
    Bestellnummer varchar(255) NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Referenzbezeichnung1 varchar(255) NULL,
    Referenzbezeichnung2 varchar(255) NULL,
    Dimensionstext varchar(255) NULL,
    Langtext varchar(max) NULL,
    Sprache varchar(255) NULL,
    Bestelltermin datetime NULL,
    Bestellwoche int NULL,
    Liefertermin datetime NULL,
    Lieferwoche int NULL,
    Wiederbeschaffungszeit smallint NULL,
    Menge decimal(21,8) NULL,
    MengeBasis decimal(21,8) NULL,
    MengeBasisEinheit varchar(255) NULL,
    MengeBasisNKS smallint NULL,
    MengeEKEinheit varchar(255) NULL,
    MengeEKUmrechnung decimal(21,8) NULL,
    MengeEKNKS smallint NULL,
    MengeEKMindest decimal(21,8) NULL,
    MengeEKGebinde decimal(21,8) NULL,
    Einzelpreis decimal(21,8) NULL,
    EinzelpreisNks smallint NULL,
    Preiseinheit int NULL,
    Rabatt decimal(21,8) NULL,
    Gesamtpreis decimal(21,8) NULL,
    GesamtpreisIntern decimal(21,8) NULL,
    WKz varchar(255) NULL,
    Besteuerung smallint NULL,
    EULand varchar(255) NULL,
    EUUStID varchar(255) NULL,
    Steuerklasse smallint NULL,
    Erloescode smallint NULL,
    ErloescodeLieferant smallint NULL,
    Kostenstelle varchar(255) NULL,
    Kostentraeger varchar(255) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE VIEW KHKEKBelegePositionen AS SELECT * FROM ELBELOREKBelegePositionen
GO
CREATE VIEW KHKVKBelegeVorgaenge AS SELECT * FROM ELBELORVKBelegeVorgaenge
GO
CREATE VIEW KHKEKBelegeVorgaenge AS SELECT * FROM ELBELOREKBelegeVorgaenge
GO
CREATE VIEW KHKVKVorgaenge AS SELECT * FROM ELBELORVKVorgaenge
GO
CREATE VIEW KHKVKVorgaengePositionen AS SELECT * FROM ELBELORVKVorgaengePositionen
GO
CREATE VIEW KHKEKVorgaengePositionen AS SELECT * FROM ELBELOREKVorgaengePositionen

GO
CREATE TABLE ELBELORBelegnachweise (
    Mandant smallint NOT NULL,
    Nummernkreis varchar(255) NOT NULL,
    Jahr smallint NOT NULL,
    BelegNummer int NULL,
    PRIMARY KEY (Mandant, Nummernkreis, Jahr)
)
GO
ALTER TABLE ELBELORKontokorrent ADD KtoTyp smallint NULL
GO
CREATE TABLE ELBELOREKBelegePositionenLager (
    Mandant smallint NOT NULL,
    BelPosID int NOT NULL,
    PlatzID int NOT NULL,
    Menge decimal(21,8) NULL,
    MengeBasis decimal(21,8) NULL,
    LagerbuchungID int NULL,
    BelPosStID int NULL,
    PRIMARY KEY (Mandant, BelPosID, PlatzID)
)
GO
CREATE VIEW KHKEKBelegePositionenLager AS SELECT * FROM ELBELOREKBelegePositionenLager
GO
-- 030 updates its KHK* document and process views (done flags, picking release, one-time customer): SQLite views take it through a trigger.
CREATE TRIGGER KHKVKVorgaengePositionen_Update INSTEAD OF UPDATE ON KHKVKVorgaengePositionen
BEGIN
    UPDATE ELBELORVKVorgaengePositionen SET GGErfuellt = NEW.GGErfuellt WHERE Mandant = OLD.Mandant AND VorPosID = OLD.VorPosID;
END
GO
CREATE TRIGGER KHKVKBelegePositionen_Update INSTEAD OF UPDATE ON KHKVKBelegePositionen
BEGIN
    UPDATE ELBELORVKBelegePositionen SET IstErledigt = NEW.IstErledigt WHERE Mandant = OLD.Mandant AND BelPosID = OLD.BelPosID;
END
GO
CREATE TRIGGER KHKEKVorgaengePositionen_Update INSTEAD OF UPDATE ON KHKEKVorgaengePositionen
BEGIN
    UPDATE ELBELOREKVorgaengePositionen SET GGErfuellt = NEW.GGErfuellt WHERE Mandant = OLD.Mandant AND VorPosID = OLD.VorPosID;
END
GO
CREATE TRIGGER KHKEKBelegePositionen_Update INSTEAD OF UPDATE ON KHKEKBelegePositionen
BEGIN
    UPDATE ELBELOREKBelegePositionen SET IstErledigt = NEW.IstErledigt WHERE Mandant = OLD.Mandant AND BelPosID = OLD.BelPosID;
END
GO
CREATE TRIGGER KHKVKBelege_Update030 INSTEAD OF UPDATE ON KHKVKBelege
BEGIN
    UPDATE ELBELORVKBelege SET Kommissionierungsfreigabe = NEW.Kommissionierungsfreigabe, A0EinmalkundeAdrNr = NEW.A0EinmalkundeAdrNr WHERE Mandant = OLD.Mandant AND BelID = OLD.BelID;
END
GO
-- 030: the user-defined fields (USER_*) of document positions and articles the code reads and writes.
ALTER TABLE ELBELORVKBelegePositionen ADD USER_MengeVP decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_ColliAnzahl decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_LieferterminUrsprung datetime NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_ReferenzBelPosID int NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD USER_MengeVP decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD USER_ColliAnzahl decimal(21,8) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD USER_LieferterminUrsprung datetime NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD USER_ReferenzBelPosID int NULL
GO
ALTER TABLE ELBELORArtikel ADD USER_IstMengeVPManuell smallint NULL
GO
-- 032 belnetor.Sage100.Integration.Lager: stock movement types, bookings and their jobs, batch stock, address links
-- of warehouses, and the inventory count lists (lines, counted batches and serial numbers, history, corrections).
GO
CREATE TABLE ELBELORLagerbewegungsarten (
    Mandant smallint NOT NULL,
    Bewegungsart varchar(20) NOT NULL,
    Bezeichnung varchar(255) NULL,
    Bestandswirkung smallint NULL,
    USER_MitEtikettierungRFID smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Bewegungsart)
)
GO
CREATE TABLE ELBELORLagerplatzbuchungen (
    Mandant smallint NOT NULL,
    BuchungsID int NOT NULL,
    Job int NULL,
    Bewegungsart varchar(20) NULL,
    Bestandswirkung smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    HerkunftsLPKennung int NULL,
    ZielLPKennung int NULL,
    BestandsID int NULL,
    MengeLager decimal(19,6) NULL,
    MengeBasis decimal(19,6) NULL,
    Einstandspreis decimal(19,6) NULL,
    Einzelpreis decimal(19,6) NULL,
    Referenz varchar(255) NULL,
    Memo varchar(max) NULL,
    Bewegungsdatum datetime NULL,
    Eingangsdatum datetime NULL,
    Jahr smallint NULL,
    Benutzer varchar(128) NULL,
    Status smallint NULL,
    Intern smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, BuchungsID)
)
GO
CREATE TABLE ELBELORLagerplatzbuchungenJobs (
    Mandant smallint NOT NULL,
    Job int NOT NULL,
    Erfassungsdatum datetime NULL,
    Belegjahr smallint NULL,
    Benutzer varchar(128) NULL,
    Standardtext varchar(255) NULL,
    PRIMARY KEY (Mandant, Job)
)
GO
CREATE TABLE ELBELORLagerplatzbestaendeChargen (
    Mandant smallint NOT NULL,
    BestandsID int NOT NULL,
    Charge varchar(255) NOT NULL,
    Menge decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BestandsID, Charge)
)
GO
CREATE TABLE ELBELORAdressenVerweise (
    Mandant smallint NOT NULL,
    Adresse int NOT NULL,
    Kategorie int NOT NULL,
    Verweis varchar(255) NOT NULL
)
GO
ALTER TABLE KHKIVBelege ADD Inventurmethode smallint NULL
GO
ALTER TABLE KHKIVBelege ADD USER_MDEInventurmethode smallint NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Position int NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Matchcode varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Lagerkennung varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Dimension1 int NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Dimension2 int NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Dimension3 int NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD InventurmethodePos smallint NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Artikelgruppe varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Hauptartikelgruppe varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Vaterartikelgruppe varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Lagermengeneinheit varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Buchbestand decimal(19,6) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Differenz decimal(19,6) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD LetzterEK decimal(19,6) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD MittlererEK decimal(19,6) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD KalkulatorischerEK decimal(19,6) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Bewertungssatz decimal(19,6) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Chargenpflichtig smallint NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Seriennrpflichtig smallint NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD EANNummer varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Sperrstatus smallint NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD Entnahmeverfahren varchar(50) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD EditFlag smallint NULL
GO
CREATE TABLE KHKIVBelegePositionenHistorie (
    Mandant smallint NOT NULL,
    ZaehllisteID int NOT NULL,
    Position int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    PlatzID int NULL,
    Istbestand decimal(19,6) NULL
)
GO
CREATE TABLE KHKIVBelegePositionenChargen (
    Mandant smallint NOT NULL,
    ZaehllisteID int NOT NULL,
    Position int NOT NULL,
    Charge varchar(255) NOT NULL,
    BestandsID int NOT NULL,
    IVBestandsID int NOT NULL,
    Gezaehlt decimal(19,6) NULL,
    Lagerbestand decimal(19,6) NULL,
    USER_Chargenpreis decimal(19,6) NULL
)
GO
CREATE TABLE KHKIVBelegePosChargenHistorie (
    Mandant smallint NOT NULL,
    ZaehllisteID int NOT NULL,
    Position int NOT NULL,
    Charge varchar(255) NOT NULL,
    BestandsID int NOT NULL,
    IVBestandsID int NOT NULL,
    Gezaehlt decimal(19,6) NULL,
    Lagerbestand decimal(19,6) NULL,
    USER_Chargenpreis decimal(19,6) NULL
)
GO
CREATE TABLE KHKIVBelegePositionenSerienNr (
    Mandant smallint NOT NULL,
    ZaehllisteID int NOT NULL,
    Position int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    BestandsID int NOT NULL,
    IVBestandsID int NOT NULL,
    Gezaehlt decimal(19,6) NULL,
    Lagerbestand decimal(19,6) NULL
)
GO
CREATE TABLE KHKIVBelegePosSerienNrHistorie (
    Mandant smallint NOT NULL,
    ZaehllisteID int NOT NULL,
    Position int NOT NULL,
    Seriennummer varchar(255) NOT NULL,
    BestandsID int NOT NULL,
    IVBestandsID int NOT NULL,
    Gezaehlt decimal(19,6) NULL,
    Lagerbestand decimal(19,6) NULL
)
GO
CREATE TABLE KHKIVBelegePositionenZugaenge (
    Mandant smallint NOT NULL,
    ZaehllisteID int NOT NULL,
    Position int NOT NULL,
    BestandsID int NOT NULL,
    Bestand decimal(19,6) NULL
)
GO
CREATE TABLE KHKIVBelegeKorrekturen (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    ZaehllisteID int NOT NULL,
    Position int NULL,
    Korrekturart int NULL,
    Beschreibung varchar(255) NULL,
    Datum datetime NULL,
    Benutzer varchar(128) NULL
)
GO
-- 035 (print processes, print marks), 014, 040: ERP tables the print engine, the Excel export and the RealTimeData macros use.
GO
CREATE TABLE ELBELORDruckprozesse2 (
    TAN int NOT NULL,
    Mandant smallint NOT NULL,
    Typ smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    Variante varchar(255) NULL,
    PRIMARY KEY (TAN, Mandant)
)
GO
CREATE TABLE ELBELORDruckprozesseBelegarten2 (
    TAN int NOT NULL PRIMARY KEY,
    DruckprozessTAN int NOT NULL,
    Belegkennzeichen varchar(255) NOT NULL,
    IstStandard smallint NULL
)
GO
CREATE TABLE ELBELORDruckprozesseDruckbelege2 (
    TAN int NOT NULL PRIMARY KEY,
    DruckprozessTAN int NOT NULL,
    Druckindex smallint NULL,
    Bemerkung varchar(255) NULL,
    BerichtName varchar(255) NULL,
    Druckmodus smallint NULL,
    Warten smallint NULL,
    Exemplare smallint NULL,
    IstHauptbeleg smallint NULL,
    IstErstesExemplarEinOriginal smallint NULL,
    abaBerichtTyp smallint NULL
)
GO
CREATE TABLE ELBELORDruckprozesseDruckbelegeBenutzer2 (
    TAN int NOT NULL PRIMARY KEY,
    DruckbelegTAN int NOT NULL,
    UserName varchar(255) NULL,
    ComputerName varchar(255) NULL,
    Drucker1 varchar(255) NULL,
    Drucker2 varchar(255) NULL,
    Drucker3 varchar(255) NULL,
    Papierschacht1 varchar(255) NULL,
    Papierschacht2 varchar(255) NULL,
    Papierschacht3 varchar(255) NULL,
    MitHintergrundbild smallint NULL,
    DruckerzuordnungAktiv smallint NULL
)
GO
CREATE TABLE ELBELORDruckbelegeKennzeichen (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Typ smallint NOT NULL,
    Druckbeleg smallint NOT NULL,
    BerichtName varchar(255) NOT NULL DEFAULT '',
    DruckbelegTAN int NULL,
    Druckindex smallint NULL,
    Warten smallint NULL,
    Exemplare smallint NULL,
    Druckkennzeichen smallint NULL,
    Datum datetime NULL,
    Mitarbeiter varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID, Typ, Druckbeleg, BerichtName)
)
GO
CREATE TABLE USysMetadataCache (
    ResourceType varchar(255) NOT NULL,
    Name varchar(255) NOT NULL,
    Language varchar(10) NOT NULL,
    KeyValue varchar(255) NOT NULL,
    Title varchar(255) NULL,
    PartnerId varchar(255) NOT NULL,
    PackageId varchar(255) NOT NULL,
    GroupName varchar(255) NULL,
    PRIMARY KEY (ResourceType, KeyValue, Language, PartnerId, PackageId)
)
GO
CREATE TABLE tblPrintMain (
    ConnID int NOT NULL,
    ID int NOT NULL,
    PrintPosType int NULL,
    InfodruckID int NULL,
    InfodruckDatum datetime NULL,
    PRIMARY KEY (ConnID, ID)
)
GO
-- The print database's article and batch rows of a print line (140's batch print add-in reads and updates them).
CREATE TABLE tblPrintPositionArtikel (
    ConnID int NOT NULL,
    ID int NOT NULL,
    Artikelnummer varchar(255) NULL
)
GO
CREATE TABLE tblPrintCharge (
    ConnID int NOT NULL,
    ID int NOT NULL,
    Charge varchar(255) NULL,
    Verfallsdatum datetime NULL
)
GO
ALTER TABLE ELBELORVKBelege ADD Status smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD Druckprozess int NULL
GO
ALTER TABLE ELBELORVKBelege ADD LagerJobID int NULL
GO
ALTER TABLE ELBELOREKBelege ADD Status smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD Druckprozess int NULL
GO
ALTER TABLE ELBELOREKBelege ADD LagerJobID int NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD LagerbuchungWirkung smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD LagerbuchungWirkung smallint NULL
GO
CREATE VIEW KHKEKBelege AS SELECT * FROM ELBELOREKBelege
GO
CREATE VIEW KHKEKBelegarten AS SELECT * FROM ELBELOREKBelegarten
GO
-- The ERP lets the code update its KHK* document views (print status and process): SQLite views take it through a trigger.
CREATE TRIGGER KHKVKBelege_Update INSTEAD OF UPDATE ON KHKVKBelege
BEGIN
    UPDATE ELBELORVKBelege SET Status = NEW.Status, Druckprozess = NEW.Druckprozess WHERE Mandant = OLD.Mandant AND BelID = OLD.BelID;
END
GO
CREATE TRIGGER KHKEKBelege_Update INSTEAD OF UPDATE ON KHKEKBelege
BEGIN
    UPDATE ELBELOREKBelege SET Status = NEW.Status, Druckprozess = NEW.Druckprozess WHERE Mandant = OLD.Mandant AND BelID = OLD.BelID;
END
GO
-- 040: user privileges (Mandant.Security); a right without a row is granted.
CREATE TABLE USysSecurityPrivileges (
    UserName varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    Permission varchar(255) NOT NULL,
    [Option] varchar(255) NOT NULL DEFAULT '',
    Recht char(1) NOT NULL,
    Erlaubt smallint NULL,
    PRIMARY KEY (UserName, Mandant, Permission, [Option], Recht)
)
GO
-- 040: the user's stored preferences (Benutzer.GetPreference/SetPreference).
CREATE TABLE USysUserPreferences (
    UserName varchar(255) NOT NULL,
    Application varchar(255) NOT NULL,
    Section varchar(255) NOT NULL,
    Form varchar(255) NOT NULL,
    Name varchar(255) NOT NULL,
    Wert varchar(max) NULL,
    PRIMARY KEY (UserName, Application, Section, Form, Name)
)
GO
-- 011 belnetorOfficeLineIntegration: bills of resources of production (variants).
CREATE TABLE ELBELORPpsRessourcenKopf (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Variante varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    [Status] varchar(1) NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Matchcode varchar(255) NULL,
    DimText varchar(255) NULL,
    Zeichnungsnummer varchar(255) NULL,
    Memo varchar(max) NULL,
    LosVon decimal(21,8) NULL,
    LosBis decimal(21,8) NULL,
    PRIMARY KEY (Mandant, Artikelnummer, Variante, AuspraegungID)
)
GO
-- 011: the user's e-mail address (sender of BasicFunctions.SendMail when none is given).
ALTER TABLE USysSecurityUser ADD EMail varchar(255) NULL
GO

-- 188 RenlarexOfficeLinePpsRueckmeldun (production feedback engine) and its host stand-ins (stock bookings, shift calendar)
ALTER TABLE ELBELORPpsRueckmeldungen ADD BatchID int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Arbeitsplatznummer varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Mitarbeiternummer varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Werkzeugnummer varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstEinmalPreis smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstRuesten smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstEnde smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD DatumZeitEnde datetime NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Schwund decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD MengeGut decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD PlatzID int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD LagerjobID int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD LagerbuchID int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Text varchar(4000) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD RueckmeldungIDVerursacher int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Status int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Lieferant varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstApKostenRuesten decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstApKostenBetrieb decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstLoKostenRuesten decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstLoKostenBetrieb decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstApKostenRuestenGes decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstApKostenBetriebGes decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstLoKostenRuestenGes decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstLoKostenBetriebGes decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstEinzelpreis decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstGesamtpreis decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD EinzelpreisManuell decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD WKZ varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Stillstandnummer varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Zusatzkosten decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Pause decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstPausenabzug smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Projekt varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstManuell smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Arbeitsplatzanteil decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Lohnanteil decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD Referenz varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD UserErstellt varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD UserGeaendert varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD DatumErstellt datetime NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD DatumGeaendert datetime NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD StatusBatch smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD UnterRmAuto smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD IstVerursacherManuell smallint NULL
GO
CREATE TABLE ELBELORPpsRueckmeldungenLager (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    BatchID int NOT NULL,
    SplitIndex smallint NULL,
    PlatzID int NOT NULL,
    Menge decimal(19,6) NULL,
    MengeLPGebucht decimal(19,6) NULL,
    LagerbuchungID int NULL,
    KZBestandBuchen smallint NULL
)
GO
CREATE TABLE ELBELORPpsRueckmeldungenSplit (
    Mandant smallint NOT NULL,
    RueckmeldungsID int NOT NULL,
    BatchID int NOT NULL,
    SplitIndex smallint NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Menge decimal(19,6) NULL,
    Einzelpreis decimal(19,6) NULL,
    LagerJobID int NULL,
    LagerbuchID int NULL
)
GO
ALTER TABLE ELBELORDispoArtikel ADD BelPosStID int NULL
GO
ALTER TABLE ELBELORDispoArtikel ADD Lieferant varchar(255) NULL
GO
ALTER TABLE ELBELORDispoArtikel ADD Materialteileart varchar(255) NULL
GO
ALTER TABLE ELBELORDispoArtikel ADD Projektnummer varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenChargen ADD BatchID int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenChargen ADD SplitIndex smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenChargen ADD PlatzID int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenChargen ADD BestandsID int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenChargen ADD MengeLPGebucht decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenChargen ADD KZBestandBuchen smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenSerienNr ADD BatchID int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenSerienNr ADD SplitIndex smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenSerienNr ADD PlatzID int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenSerienNr ADD BelIDFa int NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenSerienNr ADD Projekt varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungenSerienNr ADD KZBestandBuchen smallint NULL
GO
CREATE VIEW KHKppsRueckmeldungen AS SELECT * FROM ELBELORPpsRueckmeldungen
GO
CREATE TRIGGER KHKppsRueckmeldungen_Delete INSTEAD OF DELETE ON KHKppsRueckmeldungen BEGIN DELETE FROM ELBELORPpsRueckmeldungen WHERE RueckmeldungID = OLD.RueckmeldungID; END
GO
CREATE VIEW KHKppsRueckmeldungenSerienNr AS SELECT * FROM ELBELORPpsRueckmeldungenSerienNr
GO
CREATE TRIGGER KHKppsRueckmeldungenSerienNr_Delete INSTEAD OF DELETE ON KHKppsRueckmeldungenSerienNr BEGIN DELETE FROM ELBELORPpsRueckmeldungenSerienNr WHERE Mandant = OLD.Mandant AND RueckmeldungID = OLD.RueckmeldungID AND BatchID = OLD.BatchID AND Seriennummer = OLD.Seriennummer; END
GO
CREATE VIEW KHKppsRueckmeldungenChargen AS SELECT * FROM ELBELORPpsRueckmeldungenChargen
GO
CREATE TRIGGER KHKppsRueckmeldungenChargen_Delete INSTEAD OF DELETE ON KHKppsRueckmeldungenChargen BEGIN DELETE FROM ELBELORPpsRueckmeldungenChargen WHERE Mandant = OLD.Mandant AND RueckmeldungID = OLD.RueckmeldungID AND BatchID = OLD.BatchID AND ISNULL(Charge, '') = ISNULL(OLD.Charge, ''); END
GO
CREATE VIEW KHKPPSFaBelege AS SELECT * FROM ELBELORPpsFaBelege
GO
CREATE VIEW KHKPPSFaBelegePositionen AS SELECT * FROM ELBELORPpsFaBelegePositionen
GO
CREATE VIEW KHKppsArbeitsplaetze AS SELECT * FROM ELBELORPpsArbeitsplaetze
GO
CREATE TABLE ELBELORPpsFaBelegeBedarfVerursacher (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    RueckmeldungID int NULL,
    BatchID int NULL,
    Verursachertyp smallint NULL,
    VerursacherID int NULL,
    VerursacherSubID int NULL,
    ReferenzID int NULL,
    MengeBasis decimal(19,6) NULL,
    MengeLager decimal(19,6) NULL
)
GO
CREATE TABLE ELBELORPpsStatArtikel (
    Mandant smallint NOT NULL,
    RueckmeldungID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    BelID int NULL,
    BelPosID int NULL,
    Datum datetime NULL,
    Periode int NULL,
    Menge decimal(19,6) NULL,
    Projekt varchar(255) NULL
)
GO
CREATE TABLE ELBELORPpsWerkzeuge (
    Mandant smallint NOT NULL,
    Werkzeugnummer varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    KalkulatorischeKosten decimal(19,6) NULL,
    IstKalkKostenProStueck smallint NULL,
    StueckzahlProduziert decimal(19,6) NULL,
    ZeitProduziert decimal(19,6) NULL,
    ZeitProduziertText varchar(255) NULL,
    Matchcode varchar(255) NULL,
    PRIMARY KEY (Mandant, Werkzeugnummer)
)
GO
CREATE TABLE ELBELORPpsRessourcenbelegung (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NULL,
    BelAGPosID int NULL,
    Ressourcetyp varchar(255) NULL,
    Ressourcenummer varchar(255) NULL,
    Starttermin datetime NULL,
    Endtermin datetime NULL
)
GO
ALTER TABLE ELBELORMitarbeiter ADD Pausenabzug smallint NULL
GO
ALTER TABLE ELBELORMitarbeiter ADD Schichtplannummer varchar(255) NULL
GO
ALTER TABLE ELBELORMitarbeiter ADD KostensatzRuesten decimal(19,6) NULL
GO
ALTER TABLE ELBELORMitarbeiter ADD KostensatzBetrieb decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsArbeitsplaetze ADD Pausenabzug smallint NULL
GO
ALTER TABLE ELBELORPpsArbeitsplaetze ADD Schichtplannummer varchar(255) NULL
GO
ALTER TABLE ELBELORPpsArbeitsplaetze ADD KostensatzRuesten decimal(19,6) NULL
GO
ALTER TABLE ELBELORPpsArbeitsplaetze ADD KostensatzBetrieb decimal(19,6) NULL
GO
CREATE TABLE ELBELORPpsSchichtplanTage (
    Mandant smallint NOT NULL,
    Schichtplannummer varchar(255) NOT NULL,
    Datum datetime NOT NULL,
    Schichtmodell varchar(255) NULL,
    PRIMARY KEY (Mandant, Schichtplannummer, Datum)
)
GO
CREATE TABLE ELBELORPpsSchichtmodellPausen (
    Mandant smallint NOT NULL,
    Schichtmodell varchar(255) NOT NULL,
    PausenStart varchar(255) NOT NULL,
    PausenEnde varchar(255) NULL,
    PRIMARY KEY (Mandant, Schichtmodell, PausenStart)
)
GO

-- 001 belnetor.AbsatzplanKI: movement types that count for the sales-plan forecast
GO
ALTER TABLE ELBELORLagerbewegungsarten ADD USER_IstAbsatzplanKIWirksam smallint NULL
GO

-- 135/127 belnetor.OfficeLine.Wawi.Verleihung (rental): user fields of articles, document types, documents and
-- positions; the accounting tables the booking automat stand-in (Pelriro.Buchungsautomat) and the account managers use
GO
ALTER TABLE ELBELORArtikel ADD USER_IstVerleihartikel smallint NULL
GO
ALTER TABLE ELBELORArtikel ADD USER_VerleihungPartiepflicht smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_VerleihBewegungsartKennung smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD USER_VerleihBewegungsartKennung smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_VerleihJobID int NULL
GO
ALTER TABLE ELBELOREKBelege ADD USER_VerleihJobID int NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_VerleihBuchungID int NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD USER_VerleihBuchungID int NULL
GO
CREATE TABLE ELBELORBuchungserfassung (
    Mandant smallint NOT NULL,
    Tan int NOT NULL,
    SitzungsHandle int NULL,
    Journal smallint NULL,
    Periode int NULL,
    BelegDatum datetime NULL,
    BuchungsDatum datetime NULL,
    BelegNummer varchar(255) NULL,
    BuchungsText varchar(255) NULL,
    KontoSoll varchar(255) NULL,
    KontoHaben varchar(255) NULL,
    Betrag decimal(21,8) NULL,
    BetragEW decimal(21,8) NULL,
    Attribut int NULL,
    USER_ZusatzkostenErfassungID int NULL,
    PRIMARY KEY (Mandant, Tan)
)
GO
-- the bookings as the journal lists them (read by the tests of 050, 066, 135)
CREATE VIEW ELBELORBuchungsjournal AS SELECT * FROM ELBELORBuchungserfassung
GO
-- 108 (accruals): the booking entry's second table, whose user field the reversal stamps like the booking's
CREATE TABLE ELBELORBuchungserfassungBG (
    Mandant smallint NOT NULL, Tan int NOT NULL, USER_ZusatzkostenErfassungID int NULL, PRIMARY KEY (Mandant, Tan))
GO
CREATE TABLE ELBELORKostenbuchungen (
    Mandant smallint NOT NULL,
    Tan int NOT NULL,
    Kostenstelle varchar(255) NULL,
    Kostentraeger varchar(255) NULL,
    Betrag decimal(21,8) NULL,
    BetragEW decimal(21,8) NULL
)
GO
CREATE TABLE ELBELOROffenePosten (
    Mandant smallint NOT NULL,
    Tan int NOT NULL,
    OPNummer varchar(255) NULL,
    Kto varchar(255) NULL,
    KontoTyp smallint NULL,
    Betrag decimal(21,8) NULL,
    Datum datetime NULL
)
GO
CREATE TABLE ELBELORFestkonten (
    Mandant smallint NOT NULL,
    Typ smallint NOT NULL,
    AbPeriode int NOT NULL,
    Kto varchar(255) NULL,
    PRIMARY KEY (Mandant, Typ, AbPeriode)
)
GO
CREATE TABLE ELBELORSachkonten (
    Mandant smallint NOT NULL,
    Kto varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    KtoArt varchar(255) NULL,
    Preset varchar(255) NULL,
    PRIMARY KEY (Mandant, Kto)
)
GO
CREATE TABLE ELBELORKostenstellen (
    Mandant smallint NOT NULL,
    Kostenstelle varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    PRIMARY KEY (Mandant, Kostenstelle)
)
GO
CREATE TABLE ELBELORKostentraeger (
    Mandant smallint NOT NULL,
    Kostentraeger varchar(255) NOT NULL,
    Bezeichnung varchar(255) NULL,
    PRIMARY KEY (Mandant, Kostentraeger)
)
GO
GO
-- 036 (framework contracts: contracts, their lines and linked order lines, text blocks, text update of document lines),
-- 045/183 (sales plans of the planning engine with their positions, user mail/description): ERP tables.
GO
CREATE TABLE ELBELORRahmenvertrag (
    Id int NOT NULL,
    Mandant smallint NOT NULL,
    Typ varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungId int NULL,
    Kto varchar(255) NULL,
    Rahmenmenge decimal(19,6) NULL,
    Rahmenpreis decimal(19,6) NULL,
    Wkz varchar(255) NULL,
    Vertragsbeginn datetime NULL,
    Vertragsende datetime NULL,
    BelID int NULL,
    BelPosID int NULL,
    Belegnummer int NULL,
    Ueberbuchbar smallint NULL,
    IstBeendet smallint NULL,
    Erstellt datetime NULL,
    ErstelltBearbeiter varchar(255) NULL,
    Geaendert datetime NULL,
    GeaendertBearbeiter varchar(255) NULL,
    Beendetdatum datetime NULL,
    IstAbrufErstellt smallint NULL,
    BelIdAbruf int NULL,
    VertragsnummerExtern varchar(255) NULL,
    Aktiv smallint NULL,
    MengeneinheitVKEK varchar(255) NULL,
    VerpackungseinheitVKEK varchar(255) NULL,
    PreiseinheitVKEK smallint NULL,
    UmrechnungsfaktorVKEK decimal(19,6) NULL,
    UmrechnungsfaktorVPVKEK decimal(19,6) NULL,
    Mindestbestellmenge decimal(19,6) NULL,
    Wiederbeschaffungszeit smallint NULL,
    Vorgangsverhalten smallint NULL,
    Dispoverhalten smallint NULL,
    Rahmenvertragstext varchar(max) NULL,
    Dimensionstext varchar(255) NULL,
    Langtext varchar(max) NULL,
    Werkschluessel varchar(255) NULL,
    Abladestelle varchar(255) NULL,
    VorschauzeitWochen int NULL,
    ProtokollschwelleProzent decimal(19,6) NULL,
    NullstellungDatum datetime NULL,
    Vortragsmenge decimal(19,6) NULL,
    RahmenvertragstextHTML varchar(max) NULL,
    RahmenvertragstextRTF varchar(max) NULL,
    DimensionstextHTML varchar(max) NULL,
    DimensionstextRTF varchar(max) NULL,
    LangtextHTML varchar(max) NULL,
    LangtextRTF varchar(max) NULL,
    DFUErstellung int NULL,
    Anlieferintervall int NULL,
    Abruftag int NULL,
    StapelId int NULL,
    Fertigungsfreigabe int NULL,
    Materialfreigabe int NULL,
    Verwendungsschluessel varchar(255) NULL,
    Kontierungssschluessel varchar(255) NULL,
    BelIdLetzterEingang int NULL,
    LetzterEingangErfassung datetime NULL,
    MengeLetzterEingang decimal(19,6) NULL,
    ZeichenKunde varchar(255) NULL,
    Eingangsfortschrittszahl decimal(19,6) NULL,
    BelIdAbrufAlt int NULL,
    USER_Standort varchar(255) NULL,
    USER_Zk1Kostenart varchar(20) NULL,
    USER_Zk1Betrag decimal(19,6) NULL,
    USER_Zk1Prozentsatz decimal(19,6) NULL,
    PRIMARY KEY (Mandant, Id)
)
GO
CREATE TABLE ELBELORRahmenvertragPositionen (
    RavPosId int NOT NULL,
    Mandant smallint NOT NULL,
    RahmenId int NULL,
    PosType smallint NULL,
    Datum datetime NULL,
    Menge decimal(19,6) NULL,
    GGGeplant decimal(19,6) NULL,
    IstErledigt smallint NULL,
    Abrufnummer varchar(255) NULL,
    Norm varchar(255) NULL,
    Kennzeichen varchar(255) NULL,
    AnlageArtId smallint NULL,
    Terminart int NULL,
    DatumVDA4905 varchar(255) NULL,
    DatumVDA4905Text varchar(255) NULL,
    PRIMARY KEY (Mandant, RavPosId)
)
GO
CREATE TABLE ELBELORRahmenvertragPosVorgaenge (
    Mandant smallint NOT NULL,
    RavPosId int NOT NULL,
    VorPosId int NOT NULL,
    PRIMARY KEY (Mandant, RavPosId, VorPosId)
)
GO
CREATE TABLE ELBELORTextbausteine (
    Textbaustein varchar(255) NOT NULL,
    Klasse smallint NOT NULL,
    Sprache varchar(255) NOT NULL,
    [Text] varchar(max) NULL,
    TextHTML varchar(max) NULL,
    TextRTF varchar(max) NULL,
    PRIMARY KEY (Textbaustein, Klasse, Sprache)
)
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Langtext varchar(max) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD LangtextHTML varchar(max) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD LangtextRTF varchar(max) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Langtext varchar(max) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD LangtextHTML varchar(max) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD LangtextRTF varchar(max) NULL
GO
-- The ERP lets the code update the texts of its document lines through the KHK* views.
CREATE TRIGGER KHKVKBelegePositionen_UpdateText INSTEAD OF UPDATE ON KHKVKBelegePositionen
BEGIN
    UPDATE ELBELORVKBelegePositionen SET Langtext = NEW.Langtext, LangtextHTML = NEW.LangtextHTML, LangtextRTF = NEW.LangtextRTF WHERE Mandant = OLD.Mandant AND BelPosID = OLD.BelPosID;
END
GO
CREATE TRIGGER KHKEKBelegePositionen_UpdateText INSTEAD OF UPDATE ON KHKEKBelegePositionen
BEGIN
    UPDATE ELBELOREKBelegePositionen SET Langtext = NEW.Langtext, LangtextHTML = NEW.LangtextHTML, LangtextRTF = NEW.LangtextRTF WHERE Mandant = OLD.Mandant AND BelPosID = OLD.BelPosID;
END
GO
ALTER TABLE ELBELORArtikelplanung ADD Matchcode varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelplanung ADD Bezeichnung1 varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelplanung ADD Bezeichnung2 varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelplanung ADD Intervallart smallint NULL
GO
ALTER TABLE ELBELORArtikelplanung ADD Absatzzeitpunkt smallint NULL
GO
ALTER TABLE ELBELORArtikelplanung ADD Aktiv smallint NULL
GO
ALTER TABLE ELBELORArtikelplanung ADD AngelegtVon varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelplanung ADD AngelegtAm datetime NULL
GO
ALTER TABLE ELBELORArtikelplanung ADD GeaendertVon varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelplanung ADD GeaendertAm datetime NULL
GO
CREATE TABLE ELBELORArtikelplanungPositionen (
    Mandant smallint NOT NULL,
    PlanPosID int NOT NULL,
    PlanID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Artikelgruppe varchar(255) NULL,
    Datum datetime NULL,
    MengeBasis0 decimal(19,6) NULL,
    AngelegtVon varchar(255) NULL,
    AngelegtAm datetime NULL,
    GeaendertVon varchar(255) NULL,
    GeaendertAm datetime NULL,
    PRIMARY KEY (Mandant, PlanPosID)
)
GO
ALTER TABLE USysSecurityUser ADD Description varchar(255) NULL
GO
-- 048/049 (Belegsteuerung): accessory links of an article (purchase accessory lines) and their quantity/price tiers
CREATE TABLE ELBELORArtikelZubehoer (
    ZubehoerID int NOT NULL,
    Mandant smallint NOT NULL,
    UrsprungsArt smallint NULL,
    Ursprungsnummer varchar(50) NULL,
    UrsprungsAuspraegungID int NULL,
    ZubehoerArt smallint NULL,
    Zubehoernummer varchar(50) NULL,
    ZubehoerAuspraegungID int NULL,
    Automatisch smallint NOT NULL DEFAULT 0,
    Mengenberechnung smallint NULL,
    MengenFaktor decimal(18,6) NULL,
    Basismengeneinheit varchar(20) NULL,
    Preisgrundlagen smallint NULL,
    ManuellerPreis decimal(18,6) NULL,
    PreislisteID int NOT NULL DEFAULT 0,
    PRIMARY KEY (Mandant, ZubehoerID)
)
GO
CREATE TABLE ELBELORArtikelZubehoerStaffel (
    ZubehoerID int NOT NULL,
    Mandant smallint NOT NULL,
    Staffelart smallint NOT NULL DEFAULT 0,
    UrsprungMengePreis decimal(18,6) NOT NULL,
    ZubehoerMenge decimal(18,6) NULL
)
GO
-- 161/050 belnetor.Sage100.Wawi.Chargenkosten: the batches of document positions
GO
CREATE TABLE KHKVKBelegePositionenChargen (
    Mandant smallint NOT NULL,
    BelPosID int NOT NULL,
    BelPosStID int NOT NULL DEFAULT 0,
    Charge varchar(50) NOT NULL,
    Menge decimal(19,6) NULL,
    Einzelpreis decimal(19,6) NULL,
    PlatzID int NULL,
    PRIMARY KEY (Mandant, BelPosID, BelPosStID, Charge)
)
GO
CREATE TABLE KHKEKBelegePositionenChargen (
    Mandant smallint NOT NULL,
    BelPosID int NOT NULL,
    BelPosStID int NOT NULL DEFAULT 0,
    Charge varchar(50) NOT NULL,
    Menge decimal(19,6) NULL,
    Einzelpreis decimal(19,6) NULL,
    PlatzID int NULL,
    PRIMARY KEY (Mandant, BelPosID, BelPosStID, Charge)
)
GO
-- 064/065 belnetor.Sage100.Wawi.Extension: picking zone of a warehouse and of a storage place, Wawi lock of a period
GO
ALTER TABLE ELBELORLagerorte ADD USER_Kommissionierzone varchar(255) NULL
GO
ALTER TABLE ELBELORLagerplaetze ADD USER_Kommissionierzone varchar(255) NULL
GO
ALTER TABLE ELBELORMandantenPerioden ADD USER_IstGesperrtWawi smallint NULL
GO
-- 187/073 belnetor.Sage100.Wawi.Kundenhierarchie: sales statistics per position, hierarchy on documents, units of positions
GO
CREATE TABLE ELBELORStatVK (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    BelPosId int NULL,
    Kunde varchar(255) NULL,
    Kundengruppe varchar(255) NULL,
    Artikel varchar(255) NULL,
    Menge decimal(21,8) NULL,
    Umsatz decimal(21,8) NULL
)
GO
ALTER TABLE ELBELORArtikelgruppen ADD TempSelectKey varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_Kunde varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_Kontor varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_Zentrale varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_intZentrale varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD MengeVKUmrechnung decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD MengeVKEinheit varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD MengeVKNKS smallint NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD MengeBasiseinheit varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD MengeBasisNKS smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD A0AdressNr int NULL
GO
ALTER TABLE ELBELORAdressen ADD USER_Kunde varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD USER_Kontor varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD USER_Zentrale varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD USER_intZentrale varchar(255) NULL
GO
-- 107 (data service ReportWiegeschein through 109 DruckAppDesignerData): report parts appended to another partner's
ALTER TABLE USysMetadataCache ADD AppendToPartnerId varchar(255) NULL
GO

-- 013/116 EDIFACT tools: address and account fields of the partner lookups, the document fields of the record
-- builders, the tax table (Umsatzsteuer) and the frame contracts (RahmenvertragsHelper)
GO
ALTER TABLE ELBELORAdressen ADD Telefon varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD Telefax varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD EMail varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD USER_ILN varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD Referenz varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD Matchcode varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD Aktiv smallint NULL
GO
ALTER TABLE ELBELORKontokorrent ADD EUUStID varchar(255) NULL
GO
CREATE TABLE ELBELORSteuertabelle (
    Mandant smallint NOT NULL,
    Land varchar(255) NOT NULL,
    Steuercode smallint NOT NULL,
    Steuersatz decimal(21,8) NULL,
    PRIMARY KEY (Mandant, Land, Steuercode)
)
GO
ALTER TABLE ELBELORRahmenvertrag ADD MengeBasisAbgerufen decimal(21,8) NULL
GO
ALTER TABLE ELBELORRahmenvertrag ADD USER_Bezugsberechtigung smallint NULL
GO
-- 066 068 145 (conditions): price/discount lists and prices, booking matrix, tax table, the counter procedure spSysTan, revenue
-- sign of document types (accounts and the accounting journal: see the 135/127 block)
CREATE TABLE ELBELORPreislisten (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Bezeichnung varchar(255) NULL,
    USER_KonditionUnterdruecken smallint NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE ELBELORRabattlisten (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Bezeichnung varchar(255) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE ELBELORVKPreise (
    Mandant smallint NOT NULL,
    Preisliste int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0,
    AbMenge decimal(19,6) NOT NULL DEFAULT 0,
    Einzelpreis decimal(19,6) NOT NULL,
    Wkz varchar(3) NULL,
    GueltigAb datetime NULL,
    GueltigBis datetime NULL
)
GO
CREATE TABLE ELBELORVKRabatte (
    Mandant smallint NOT NULL,
    Rabattliste int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AbMenge decimal(19,6) NOT NULL DEFAULT 0,
    Rabattsatz decimal(19,6) NOT NULL
)
GO
CREATE TABLE ELBELORBuchungsmatrix (
    Mandant smallint NULL,
    SollKto varchar(255) NULL,
    SollArt varchar(255) NULL,
    HabenKto varchar(255) NULL,
    HabenArt varchar(255) NULL,
    OpEingabe smallint NULL,
    OpVzt smallint NULL,
    Saldovortrag smallint NULL,
    Summenvortrag smallint NULL,
    Steuerauswahl smallint NULL,
    Steuervorschlag varchar(255) NULL,
    Anlagenbuchungen int NULL,
    Beschreibung varchar(255) NULL,
    Benutzermeldung int NULL,
    Buchungstext varchar(255) NULL
)
GO
ALTER TABLE ELBELORVKBelegarten ADD StatistikUmsatzWirkung smallint NULL
GO
CREATE PROCEDURE spSysTan @Mandant smallint, @Table varchar(255), @Increment int, @Tan int OUTPUT
AS
BEGIN
    IF NOT EXISTS (SELECT 1 FROM USysTan WHERE Mandant = @Mandant AND Name = @Table)
        INSERT INTO USysTan (Name, Mandant, Wert) VALUES (@Table, @Mandant, 0)
    UPDATE USysTan SET Wert = Wert + @Increment WHERE Mandant = @Mandant AND Name = @Table
    SELECT @Tan = Wert FROM USysTan WHERE Mandant = @Mandant AND Name = @Table
END
GO
-- 066 (conditions): the user-defined fields the conditions add to customers, document types, documents and positions
ALTER TABLE ELBELORKontokorrent ADD USER_Konditionsliste varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_IstStaffelKonditionenAuto smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_Konditionsliste varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_IstPreisbasisLiefertermin smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_IstStaffelKonditionenAuto smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_KondBasisWirksamBetrag decimal(19,6) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_KondEinzelPreis decimal(19,6) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_KondOriginalPreis decimal(19,6) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_KondOriginalPreisManuell smallint NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_KondOriginalRabatt decimal(19,6) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_KonditionUnterdruecken smallint NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_KonditionenBetrag decimal(19,6) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_KonditionenBetragNichtWirksam decimal(19,6) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_KonditionenSatz decimal(19,6) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD USER_KonditionenSatzNichtWirksam decimal(19,6) NULL
GO
-- 034 belnetor.Sage100.Integration.Pps (production orders, feedback, resource lists): resource list positions, customer articles
CREATE TABLE ELBELORPpsRessourcenPositionen (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    Variante varchar(255) NOT NULL,
    AuspraegungIDKopf int NOT NULL,
    Position smallint NOT NULL,
    RessourceTyp varchar(255) NULL,
    RessourceNummer varchar(255) NULL,
    AuspraegungID int NULL,
    Menge decimal(21,8) NULL,
    Fremdfertiger varchar(255) NULL,
    BelPosID int NULL,
    PosVariante varchar(255) NULL,
    Materialteileart smallint NULL,
    Auspraegungstyp smallint NULL,
    PRIMARY KEY (Mandant, Artikelnummer, Variante, AuspraegungIDKopf, Position)
)
GO
CREATE TABLE ELBELORArtikelKunden (
    Mandant smallint NOT NULL,
    Kunde varchar(255) NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Einzelpreis decimal(21,8) NULL,
    USER_XMLContractNumber varchar(255) NULL,
    USER_RessourcenVariante varchar(20) NULL,
    PRIMARY KEY (Mandant, Kunde, Artikelnummer, AuspraegungID)
)
GO
-- 104 VerpackVerordnung (packaging regulation): country of the document address, opt-out of the statistics quantities
ALTER TABLE ELBELORVKBelege ADD A0Land varchar(3) NULL
GO
ALTER TABLE ELBELOREKBelege ADD A0Land varchar(3) NULL
GO
ALTER TABLE ELBELORKontokorrent ADD USER_OhneVerpackungStatistikmengen smallint NULL
GO
ALTER TABLE ELBELORArtikel ADD USER_OhneVerpackungStatistikmengen smallint NULL
GO
-- 054/055 belnetor.Sage100.Wawi.ErwDruck: contact persons and their assignment per document kind, e-mail settings per address
-- and document kind, e-mail texts, document-type flags, the document's language/editor/contacts/status date, account
-- invoice circle, mail settings (USysSetup) and the print-position text table
CREATE TABLE ELBELORAnsprechpartner (
    Nummer int NOT NULL,
    Mandant smallint NOT NULL,
    Adresse int NULL,
    Anrede varchar(255) NULL,
    Vorname varchar(255) NULL,
    Nachname varchar(255) NULL,
    Briefanrede varchar(255) NULL,
    EMail varchar(255) NULL,
    Ansprechpartner varchar(255) NULL,
    USER_PalettenExportDateiname varchar(255) NULL,
    PRIMARY KEY (Mandant, Nummer)
)
GO
CREATE VIEW KHKAnsprechpartner AS SELECT * FROM ELBELORAnsprechpartner
GO
CREATE TABLE ELBELORAnsprechpartnerZuordnung (
    Adresse int NOT NULL,
    Typ int NOT NULL,
    Mandant smallint NOT NULL,
    Ansprechpartner int NULL,
    PRIMARY KEY (Mandant, Adresse, Typ)
)
GO
CREATE TABLE ELBELORAdressenBelegartenKommunikation (
    Adresse int NOT NULL,
    TypBelegart int NOT NULL,
    Mandant smallint NOT NULL,
    StandardEMailAn smallint NULL,
    StandardEMailCc smallint NULL,
    StandardEMailBcc smallint NULL,
    EMailAn varchar(255) NULL,
    EMailCc varchar(255) NULL,
    EMailBcc varchar(255) NULL,
    PRIMARY KEY (Mandant, Adresse, TypBelegart)
)
GO
CREATE TABLE ELBELORAdressenBelegartenEMailZuordnung (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Adresse int NULL,
    TypBelegart int NULL,
    Ansprechpartner int NULL,
    EMailAn smallint NULL,
    EMailCc smallint NULL,
    EMailBcc smallint NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE ELBELOREmailTexte (
    Benutzer varchar(255) NOT NULL,
    Sprache varchar(255) NOT NULL,
    Belegart int NOT NULL,
    Mandant smallint NOT NULL,
    EMailBetreff varchar(255) NULL,
    EMailAnsprache varchar(255) NULL,
    EMailText varchar(max) NULL,
    EMailTextHTML varchar(max) NULL,
    EMailSignatur varchar(max) NULL,
    EMailSignaturHTML varchar(max) NULL,
    EMailAn varchar(255) NULL,
    EMailCc varchar(255) NULL,
    EMailBcc varchar(255) NULL,
    PRIMARY KEY (Mandant, Benutzer, Sprache, Belegart)
)
GO
ALTER TABLE ELBELORVKBelegarten ADD Ansprechpartnerzuordnung int NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD Gleichgewichtsstatistik smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD MitFibuUebergabe smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD BezeichnungReport varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD Initialbeleg smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD Ansprechpartnerzuordnung int NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD Gleichgewichtsstatistik smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD MitFibuUebergabe smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD BezeichnungReport varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD Initialbeleg smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD A0AnsprechpartnerID int NULL
GO
ALTER TABLE ELBELORVKBelege ADD A1AnsprechpartnerID int NULL
GO
ALTER TABLE ELBELORVKBelege ADD RechnungAnsprechpartnerID int NULL
GO
ALTER TABLE ELBELORVKBelege ADD Rechnungsempfaenger varchar(255) NULL
GO
ALTER TABLE ELBELORKontokorrent ADD Rechnungskreis varchar(255) NULL
GO
ALTER TABLE ELBELORKontokorrent ADD USER_EmailBetreff varchar(255) NULL
GO
CREATE TABLE tELBELORPrintPositionText (
    ConnID int NOT NULL,
    ID int NOT NULL,
    [Text] varchar(max) NULL
)
GO
ALTER TABLE ELBELOREKBelege ADD A0AnsprechpartnerID int NULL
GO
ALTER TABLE ELBELOREKBelege ADD A1AnsprechpartnerID int NULL
GO
ALTER TABLE ELBELOREKBelege ADD RechnungAnsprechpartnerID int NULL
GO
-- 066 belnetor.Sage100.Wawi.Konditionen: the demand causers of purchase document lines (price origin: the purchase line
-- covering a sales line)
CREATE TABLE ELBELOREKBelegePositionenBedarfVerursacher (
    Mandant smallint NOT NULL,
    BelPosID int NOT NULL,
    VerursacherID int NOT NULL,
    Verursachertyp int NOT NULL,
    PRIMARY KEY (Mandant, BelPosID, VerursacherID, Verursachertyp)
)
GO
CREATE VIEW KHKEKBelegePositionenBedarfVerursacher AS SELECT * FROM ELBELOREKBelegePositionenBedarfVerursacher
GO
-- 052 053 Disposition: the location of a planning stack
GO
ALTER TABLE ELBELORDispoStapel ADD USER_Standort varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelege ADD USER_Standort varchar(255) NULL
GO
-- 012 (older print engine for Abf documents): print forms (general, country 1 and 4), the print processes of document types
-- and their steps, production-order purchase quantities; a document's language, form variant and print status date/user.
CREATE TABLE ELBELORDruckbelege (
    Druckbeleg smallint NOT NULL,
    Typ smallint NOT NULL,
    Report varchar(255) NULL,
    PartnerId varchar(255) NULL,
    LoesungId varchar(255) NULL,
    PRIMARY KEY (Druckbeleg, Typ)
)
GO
CREATE TABLE ELBELORDruckbelegeD (
    Druckbeleg smallint NOT NULL,
    Typ smallint NOT NULL,
    Report varchar(255) NULL,
    PartnerId varchar(255) NULL,
    LoesungId varchar(255) NULL,
    PRIMARY KEY (Druckbeleg, Typ)
)
GO
CREATE TABLE ELBELORDruckbelegeA (
    Druckbeleg smallint NOT NULL,
    Typ smallint NOT NULL,
    Report varchar(255) NULL,
    PartnerId varchar(255) NULL,
    LoesungId varchar(255) NULL,
    PRIMARY KEY (Druckbeleg, Typ)
)
GO
CREATE TABLE ELBELORDruckprozesseBelegarten (
    Druckprozess int NOT NULL,
    Typ smallint NOT NULL,
    Belegkennzeichen varchar(255) NOT NULL,
    Formularvariante varchar(255) NOT NULL,
    Standard smallint NULL,
    PRIMARY KEY (Druckprozess, Typ, Belegkennzeichen, Formularvariante)
)
GO
CREATE TABLE ELBELORDruckprozesseDruckbelege (
    Druckprozess int NOT NULL,
    Typ smallint NOT NULL,
    Druckbeleg smallint NOT NULL,
    Druckindex smallint NULL,
    Warten smallint NULL,
    Exemplare smallint NULL,
    Druckmodus smallint NULL,
    PRIMARY KEY (Druckprozess, Typ, Druckbeleg)
)
GO
CREATE TABLE KHKPPSFfBestellmengen (
    Mandant smallint NOT NULL,
    BelIdBestellung int NOT NULL,
    BelIdFa int NOT NULL,
    PRIMARY KEY (Mandant, BelIdBestellung, BelIdFa)
)
GO
ALTER TABLE ELBELORVKBelege ADD Sprache varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD Formularvariante varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD StatusDatum datetime NULL
GO
ALTER TABLE ELBELORVKBelege ADD StatusBearbeiter varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelege ADD Sprache varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelege ADD Formularvariante varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelege ADD StatusDatum datetime NULL
GO
ALTER TABLE ELBELOREKBelege ADD StatusBearbeiter varchar(255) NULL
GO
CREATE TRIGGER KHKVKBelege_Update012 INSTEAD OF UPDATE ON KHKVKBelege
BEGIN
    UPDATE ELBELORVKBelege SET StatusDatum = NEW.StatusDatum, StatusBearbeiter = NEW.StatusBearbeiter WHERE Mandant = OLD.Mandant AND BelID = OLD.BelID;
END
GO
CREATE TRIGGER KHKEKBelege_Update012 INSTEAD OF UPDATE ON KHKEKBelege
BEGIN
    UPDATE ELBELOREKBelege SET StatusDatum = NEW.StatusDatum, StatusBearbeiter = NEW.StatusBearbeiter WHERE Mandant = OLD.Mandant AND BelID = OLD.BelID;
END
GO
-- 034 (production): resource heads of external production are left out of the variant lookups.
ALTER TABLE ELBELORPpsRessourcenKopf ADD IstFremdfertigung smallint NULL
GO
-- 037 (reservations): inventory movement types, the receipt movement type of a document type
ALTER TABLE ELBELORLagerbewegungsarten ADD Inventurbuchung smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD LagerbewegungsartPositiv varchar(20) NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD LagerbewegungsartPositiv varchar(20) NULL
GO
-- 099 100 (Steuerfälle, extended tax cases): country of the invoice recipient, taxation of the document, tax code of a
-- position; user fields shipping origin and "tax codes chosen on the form"
ALTER TABLE ELBELORVKBelege ADD A2Land varchar(3) NULL
GO
ALTER TABLE ELBELOREKBelege ADD A2Land varchar(3) NULL
GO
ALTER TABLE ELBELORVKBelege ADD Besteuerung smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD Besteuerung smallint NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Steuercode smallint NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Steuercode smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_Abgangsort varchar(50) NULL
GO
ALTER TABLE ELBELOREKBelege ADD USER_Abgangsort varchar(50) NULL
GO
ALTER TABLE ELBELORVKBelege ADD USER_IstSteuercodeByOL smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD USER_IstSteuercodeByOL smallint NULL
GO
-- 056 059 137 (ErwKundLiefPflege): document types whose documents are checked against the account-article rules
ALTER TABLE ELBELORVKBelegarten ADD USER_KundenLiefArtikelPruefen smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD USER_KundenLiefArtikelPruefen smallint NULL
GO
-- 037/043 (reservations): the user fields of document types (reservation effect, mode, capture mode) and of
-- warehouses (reservable for sales / production)
ALTER TABLE ELBELORVKBelegarten ADD USER_ReservierungWirkung smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_ReservierungModus smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_ReservierungModusErfassung smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD USER_ReservierungWirkung smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD USER_ReservierungModus smallint NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD USER_ReservierungModusErfassung smallint NULL
GO
ALTER TABLE ELBELORLagerorte ADD USER_ReservierungVerkauf smallint NULL
GO
ALTER TABLE ELBELORLagerorte ADD USER_ReservierungPps smallint NULL
GO
-- 050/161 (batch costs): the batch's key "article::variant::batch" the batch-cost statements join on
ALTER TABLE ELBELORChargen ADD abaArtikelCharge varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD GesamtpreisInternEW decimal(21,8) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD GesamtpreisInternEW decimal(21,8) NULL
GO
-- 104/105/008 belnetor.Sage100.Wawi.VerpackVerordnung: the batches of document positions under their ELBELOR names (the internal position total: see 050/161)
GO
CREATE VIEW ELBELORVKBelegePositionenChargen AS SELECT * FROM KHKVKBelegePositionenChargen
GO
CREATE VIEW ELBELOREKBelegePositionenChargen AS SELECT * FROM KHKEKBelegePositionenChargen
GO
-- 060/061/028 Etikettierung (labels): the label report/printer per user and mode, the gross-price flag of accounts,
-- customer article numbers and texts, the demand originator of a production order, the language of an address,
-- the labelling flag of stock movement types and the label report/printer of document types; 063: the fixed assets
-- (their asset group is a group in ELBELORGruppen) with their default label count
CREATE TABLE USysabaUser (
    Mandant smallint NOT NULL,
    UserName varchar(255) NOT NULL,
    Bearbeitungsart smallint NOT NULL,
    BerichtName varchar(255) NULL,
    DruckerName varchar(255) NULL,
    [Timestamp] rowversion NULL
)
GO
ALTER TABLE ELBELORKontokorrent ADD Preiskennzeichen smallint NULL
GO
ALTER TABLE ELBELORArtikelKunden ADD Referenznummer varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelKunden ADD Bezeichnung1 varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelKunden ADD Bezeichnung2 varchar(255) NULL
GO
ALTER TABLE ELBELORPpsFaBelege ADD VerursacherID int NULL
GO
ALTER TABLE ELBELORAdressen ADD Sprache varchar(255) NULL
GO
ALTER TABLE ELBELORLagerbewegungsarten ADD USER_MitEtikettierung smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_EtikettBericht varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_EtikettDrucker varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD USER_EtikettBericht varchar(255) NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD USER_EtikettDrucker varchar(255) NULL
GO
ALTER TABLE ELBELORArtikel ADD USER_EtikettPreis smallint NULL
GO
CREATE TABLE ELBELORAnlagen (
    Mandant smallint NOT NULL,
    Anlage varchar(255) NOT NULL,
    Anlagegruppe varchar(255) NULL,
    PRIMARY KEY (Mandant, Anlage)
)
GO
ALTER TABLE ELBELORAnlagen ADD USER_Etikett smallint NULL
GO
ALTER TABLE ELBELORAdressen ADD USER_KundeVKPreis varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelVarianten ADD USER_NaehrwertHinweis varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelVarianten ADD USER_NaehrwertMEProHundert varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelVarianten ADD USER_NaehrwertPortionME varchar(255) NULL
GO
ALTER TABLE ELBELORArtikelVarianten ADD USER_NaehrwertPortionMenge decimal(21,8) NULL
GO
ALTER TABLE ELBELORArtikelVarianten ADD USER_NaehrwertPortionMengeNks smallint NULL
GO
CREATE TABLE ELBELORVKBelegePositionenLager (
    Mandant smallint NOT NULL,
    BelPosID int NOT NULL,
    PlatzID int NOT NULL,
    Menge decimal(21,8) NULL,
    MengeBasis decimal(21,8) NULL,
    LagerbuchungID int NULL,
    BelPosStID int NULL,
    PRIMARY KEY (Mandant, BelPosID, PlatzID)
)
GO
-- 056 137 (ErwKundLiefPflege): the ERP's text blocks (class 1: document texts) and the document types they are printed for
ALTER TABLE ELBELORTextbausteine ADD Mandant smallint NULL
GO
CREATE TABLE ELBELORTextbausteineBelegarten (
    Mandant smallint NOT NULL,
    Textbaustein varchar(50) NOT NULL,
    Belegart varchar(10) NOT NULL,
    Art smallint NULL,
    PRIMARY KEY (Mandant, Textbaustein, Belegart)
)
GO
-- 074 (MDE back end: count lists of the MDE inventory, their user fields and history heads)
ALTER TABLE KHKIVBelege ADD USER_OhneNVEBehandlung smallint NULL
GO
ALTER TABLE KHKIVBelege ADD USER_Standort varchar(255) NULL
GO
CREATE TABLE KHKIVBelegeHistorie (
    Zaehlliste varchar(255) NULL,
    Jahr smallint NOT NULL,
    Mandant smallint NOT NULL,
    Zaehldatum datetime NULL,
    IstVerbucht smallint NULL,
    ZaehllisteID int NOT NULL,
    Inventurmethode smallint NULL,
    USER_MDEInventurmethode smallint NULL,
    USER_OhneNVEBehandlung smallint NULL,
    USER_Standort varchar(255) NULL,
    PRIMARY KEY (Jahr, Mandant, ZaehllisteID)
)
GO
ALTER TABLE ELBELORDispoStapelPositionen ADD Projektnummer varchar(255) NULL
GO
-- RENROZO batches (086): descriptions of the security permissions (Mandant.Security.Permissions)
CREATE TABLE USysSecurityPermissions (
    Permission varchar(255) NOT NULL PRIMARY KEY,
    Description varchar(255) NULL
)
GO
-- 026 095 (RENROZO pallets): the recipient's matchcode of a sales document
ALTER TABLE ELBELORVKBelege ADD A0Matchcode varchar(255) NULL
GO
-- 056 059 (ErwKundLiefPflege, EKL-05): the references of a sales position (a cancellation's Referenz1 = the cancelled
-- position)
CREATE TABLE KHKVKBelegePositionenReferenz (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    BelPosID int NOT NULL,
    Referenz1 int NULL,
    PRIMARY KEY (Mandant, BelPosID)
)
GO
-- 056 059 (EKL-05): the EU country a sales document is delivered to, its reference number; the position kind as the
-- proof of arrival reads it (PosType, 1 = article), the position's second description
ALTER TABLE ELBELORVKBelege ADD EULand varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD Referenznummer varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD PosType smallint NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Bezeichnung2 varchar(255) NULL
GO
-- 101 102 128 Verfuegbarkeit: production planning stacks and their lines, the demand causers of planning stack lines
CREATE TABLE ELBELORPpsDispoStapel (
    Mandant smallint NOT NULL,
    Stapelkennung varchar(255) NOT NULL,
    Dispowoche int NULL,
    Dispotermin datetime NULL,
    Terminierung smallint NULL,
    MindestmengeCheck smallint NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Mandant, Stapelkennung)
)
GO
CREATE TABLE ELBELORPpsDispoStapelPositionen (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    Stapelkennung varchar(255) NULL,
    Dispowoche int NULL,
    Dispotermin datetime NULL,
    Starttermin datetime NULL,
    Startwoche int NULL,
    Endtermin datetime NULL,
    Endwoche int NULL,
    Terminierung smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Matchcode varchar(255) NULL,
    Variante varchar(255) NULL,
    Bedarfsmenge decimal(19,6) NULL,
    Fertigungsmenge decimal(19,6) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE ELBELORDispoStapelPositionenVerursacher (
    Mandant smallint NOT NULL,
    Verursachertyp smallint NOT NULL,
    DispoPosID int NOT NULL,
    DispoPosTyp smallint NOT NULL,
    VerursacherID int NOT NULL,
    VerursacherSubID int NOT NULL,
    ReferenzID int NULL,
    MengeBasis decimal(19,6) NULL,
    Dispositionsart smallint NOT NULL DEFAULT 0,
    PRIMARY KEY (Mandant, Verursachertyp, DispoPosID, DispoPosTyp, VerursacherID, VerursacherSubID)
)
GO
-- 037 042 (reservation info of a sales position): the bill-of-materials kind of a sales document position
ALTER TABLE ELBELORVKBelegePositionen ADD Stuecklistentyp smallint NULL
GO
ALTER TABLE KHKVKBelegeStuecklisten ADD BelPosID int NULL
GO
ALTER TABLE KHKVKBelegeStuecklisten ADD Artikelnummer varchar(255) NULL
GO
ALTER TABLE KHKVKBelegeStuecklisten ADD AuspraegungID int NULL
GO
-- 048 049 (parts of a trade kit) and the document loader: the base quantity of a parts-list line and its factor per
-- base unit of the position
ALTER TABLE KHKVKBelegeStuecklisten ADD MengeBasis decimal(21,8) NULL
GO
ALTER TABLE KHKVKBelegeStuecklisten ADD MengeFaktor decimal(21,8) NULL
GO
-- 053 (Disposition RealTimeData): the AppDesigner's screen parts (metadata provider); details of a package name it in MasterName
CREATE TABLE USysRtdParts (
    Name varchar(255) NOT NULL,
    FullName varchar(255) NULL,
    PartType smallint NOT NULL,
    Title varchar(255) NULL,
    KeyValue varchar(255) NULL,
    PartnerId varchar(255) NULL,
    PackageId varchar(255) NULL,
    MasterName varchar(255) NULL
)
GO
-- 052 053 (disposition production orders): the location a production order is planned for
ALTER TABLE ELBELORPpsFaBelege ADD USER_Standort varchar(255) NULL
GO
-- 052 053 (disposition sales documents, stock documents screen): the location of a sales document
ALTER TABLE ELBELORVKBelege ADD USER_Standort varchar(255) NULL
GO
-- 124 (address import): first contact and postal town of an address, the collective-account setting of an account, the
-- bank accounts of addresses, the tax code of a (collective) general ledger account
ALTER TABLE ELBELORAdressen ADD Erstkontakt datetime NULL
GO
ALTER TABLE ELBELORAdressen ADD PostOrt varchar(255) NULL
GO
ALTER TABLE ELBELORKontokorrent ADD Sammelkto smallint NULL
GO
ALTER TABLE ELBELORSachkonten ADD Steuercode smallint NULL
GO
CREATE TABLE ELBELORBankverbindungenD (
    ID int NOT NULL,
    Mandant smallint NOT NULL,
    Adresse int NULL,
    Attribut int NULL,
    BLZ varchar(255) NULL,
    Konto varchar(255) NULL,
    Matchcode varchar(255) NULL,
    ZahlungStandard smallint NULL,
    LastschriftStandard smallint NULL,
    PRIMARY KEY (ID, Mandant)
)
GO
-- 074 (MDE): the carrier user field of a sales document, stamped from the shipping method before save
ALTER TABLE ELBELORVKBelege ADD USER_Spedition varchar(255) NULL
GO
-- 052 053 (sales-plan growth recalculation): the plan position's second quantity
ALTER TABLE ELBELORArtikelplanungPositionen ADD MengeBasis1 decimal(19,6) NULL
GO
-- 003 053 (disposition history): the storage location of a stock row
ALTER TABLE ELBELORLagerplatzbestaende ADD Lagerkennung varchar(255) NULL
GO
-- 003 053 (disposition history): document kinds that count for the disposition
ALTER TABLE ELBELOREKBelegarten ADD Disposition smallint NULL
GO
ALTER TABLE ELBELORVKBelegarten ADD Disposition smallint NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD Lieferwoche int NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD Lieferwoche int NULL
GO
ALTER TABLE ELBELOREKBelege ADD A0Einmalkunde smallint NULL
GO
ALTER TABLE ELBELORVKBelege ADD A0Einmalkunde smallint NULL
GO
ALTER TABLE ELBELOREKBelege ADD A0Matchcode varchar(255) NULL
GO
-- 057 058 (extended price entry): validity and decimals of price/discount lists, their articles, currencies
ALTER TABLE ELBELORPreislisten ADD GueltigVon datetime NULL
GO
ALTER TABLE ELBELORPreislisten ADD GueltigBis datetime NULL
GO
ALTER TABLE ELBELORPreislisten ADD DezimalstellenPreis smallint NULL
GO
ALTER TABLE ELBELORPreislisten ADD Wkz varchar(3) NULL
GO
ALTER TABLE ELBELORRabattlisten ADD GueltigVon datetime NULL
GO
ALTER TABLE ELBELORRabattlisten ADD GueltigBis datetime NULL
GO
CREATE TABLE ELBELORPreislistenArtikel (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    ListeID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0,
    AbMenge decimal(19,6) NOT NULL DEFAULT 0,
    Einzelpreis decimal(19,6) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE ELBELORRabattlistenArtikel (
    Mandant smallint NOT NULL,
    ID int NOT NULL,
    ListeID int NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL DEFAULT 0,
    AbMenge decimal(19,6) NOT NULL DEFAULT 0,
    Rabattsatz decimal(19,6) NULL,
    PRIMARY KEY (Mandant, ID)
)
GO
CREATE TABLE ELBELORWaehrungen (
    Wkz varchar(3) NOT NULL PRIMARY KEY,
    Nks smallint NULL
)
GO
-- 050 (batch costs: the recalculated unit price of a material withdrawal written into its stock posting)
ALTER TABLE ELBELORLagerplatzbuchungen ADD MEK decimal(19,6) NULL
GO
-- 074 015 (MDE inventory): who counted a count-list line, on which device and when; copied into the history lines
ALTER TABLE KHKIVBelegePositionen ADD USER_MDEZeit datetime NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD USER_MDEBearbeiter varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionen ADD USER_MDEGeraetName varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionenHistorie ADD USER_MDEZeit datetime NULL
GO
ALTER TABLE KHKIVBelegePositionenHistorie ADD USER_MDEBearbeiter varchar(255) NULL
GO
ALTER TABLE KHKIVBelegePositionenHistorie ADD USER_MDEGeraetName varchar(255) NULL
GO

-- 089 (batch analyses): the AppDesigner's data classes (search classes) that DataClassLogic checks a value against:
-- the query of each (parameters @Mandant, @Value1, @Value2; first column the key, second the matchcode)
CREATE TABLE USysDataClasses (
    Name varchar(255) NOT NULL PRIMARY KEY,
    SqlText varchar(max) NULL
)
GO
-- 087/089 (batch recipients, inherited analyses through 025's ChargenEmpfaengerData): the variants of both batches of a goods usage
ALTER TABLE dalnoViaWareneinsatz ADD AuspraegungID int NULL
GO
ALTER TABLE dalnoViaWareneinsatz ADD WEAuspraegungID int NULL
GO
-- 015 belnetor.OfficeLine.Wawi.MDE: the lines of a bill of resources as the MDE converter reads them
ALTER TABLE ELBELORPpsRessourcenPositionen ADD PositionVariante varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRessourcenPositionen ADD Matchcode varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRessourcenPositionen ADD MengeNks smallint NULL
GO
ALTER TABLE ELBELORPpsRessourcenPositionen ADD Umrechnungsfaktor decimal(21,8) NULL
GO
ALTER TABLE ELBELORPpsRessourcenPositionen ADD Lagermengeneinheit varchar(255) NULL
GO
ALTER TABLE ELBELORPpsRessourcenPositionen ADD SollEinzelpreis decimal(21,8) NULL
GO
ALTER TABLE ELBELORPpsRessourcenPositionen ADD PlatzID int NULL
GO
-- 108 (additional costs' accruals): the posting-entry sessions it looks its session up in (the accounting's Sitzung writes them)
CREATE TABLE ELBELORBuchungserfassungSitzungen (
    Mandant smallint NOT NULL, Sitzung int NOT NULL, Typ smallint NULL, Periode int NULL, Benutzer varchar(50) NULL,
    Bezeichnung varchar(255) NULL, Buchungsdatum datetime NULL, Datum datetime NULL, Journal smallint NULL, IstOffen smallint NULL,
    PRIMARY KEY (Mandant, Sitzung))
GO
-- 173/018 (RENROZO batches in VB): open items of financial accounting flagged for clarification by the release state of
-- the delivered batches (BasicFunctions.SetStatusOffenerPosten/Reverse), the documents' accounting transaction and the
-- purchase document types that require proof of origin
CREATE TABLE ELBELOROpHauptsatz (
    Mandant smallint NOT NULL,
    Tan int NOT NULL,
    Kto varchar(255) NULL,
    Klaerung smallint NULL,
    IstAusgebucht smallint NULL,
    Memo varchar(max) NULL,
    PRIMARY KEY (Mandant, Tan)
)
GO
ALTER TABLE ELBELOREKBelege ADD FibuTAN int NULL
GO
ALTER TABLE ELBELOREKBelegarten ADD MitNachweisPflicht smallint NULL
GO
-- 018 (batch expiry from the material withdrawals) reads the batches under the ERP's view name
CREATE VIEW KHKChargen AS SELECT * FROM ELBELORChargen
GO
-- 019 (pallets: address of a picking document): the rest of the postal address
ALTER TABLE ELBELORAdressen ADD PostPLZ varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD PostStrasse varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD PostZusatz varchar(255) NULL
GO
ALTER TABLE ELBELORAdressen ADD PostLand varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelege ADD Referenzzeichen varchar(255) NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD "Index" int NULL
GO
-- 019 (abaIFA): internal production orders and their components
CREATE TABLE ELBELORIFAuftraege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Bezeichnung1 varchar(255) NULL,
    MengeBasis decimal(21,8) NULL,
    MengeBasisEinheit varchar(255) NULL,
    Liefertermin datetime NULL,
    PRIMARY KEY (Mandant, BelID)
)
GO
CREATE VIEW KHKIFAuftraege AS SELECT * FROM ELBELORIFAuftraege
GO
CREATE TABLE ELBELORIFAuftraegeStuecklisten (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    Sortierung int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    MengeFaktor decimal(21,8) NULL,
    MengeBasis decimal(21,8) NULL,
    MengeBasisEinheit varchar(255) NULL,
    PRIMARY KEY (Mandant, BelID, Sortierung)
)
GO
CREATE VIEW KHKIFAuftraegeStuecklisten AS SELECT * FROM ELBELORIFAuftraegeStuecklisten
GO
-- 097/077: the stock assistant (Lagerassistent) a screen saves under its Guid and loads again: article, places of origin
-- and target, and per row a place (Art 0, 1 assigned for withdrawal), a batch (2 withdrawn, 3 added) or a serial number
-- (4 withdrawn, 5 added)
CREATE TABLE ELBELORLagerassistent (
    Guid varchar(36) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Lagerplatzzuordnung smallint NULL,
    LagerplatzHerkunft int NULL,
    LagerplatzZiel int NULL,
    MengeGesamtLME decimal(19,6) NULL
)
GO
CREATE TABLE ELBELORLagerassistentDaten (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Guid varchar(36) NOT NULL,
    Art smallint NOT NULL,
    PlatzHandle int NULL,
    Kurzbezeichnung varchar(255) NULL,
    BestandsHandle int NULL,
    Charge varchar(255) NULL,
    Seriennummer varchar(255) NULL,
    Menge decimal(19,6) NULL,
    MengeBasis decimal(19,6) NULL,
    Verfallsdatum datetime NULL,
    Timestamp varchar(255) NULL
)
GO
-- the main rows of the document print run's temporary tables (012 PrintEngineBelegAbf.AddMainDataSet, for 140's load carriers)
CREATE TABLE tELBELORPrintMain (
    ConnID int NOT NULL,
    ID int NOT NULL,
    InfodruckId int NOT NULL,
    InfodruckDatum datetime NOT NULL,
    PrintPosType smallint NULL,
    PRIMARY KEY (ConnID, ID, InfodruckId, InfodruckDatum)
)
GO
-- 095 (the documents a shipping unit stands on): quantity kind and its decimals, position type and save state of the positions
ALTER TABLE ELBELORVKBelegePositionen ADD MengeArt smallint NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD MengeVPNKS smallint NULL
GO
ALTER TABLE ELBELORVKBelegePositionen ADD SaveStatus smallint NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD MengeArt smallint NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD MengeBasisNKS smallint NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD MengeEKNKS smallint NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD PosType smallint NULL
GO
ALTER TABLE ELBELOREKBelegePositionen ADD SaveStatus smallint NULL
GO
ALTER TABLE ELBELORPpsRueckmeldungen ADD [Timestamp] rowversion NULL
GO
-- 022 (rough production plan): the shift plans' days with their shift model, and the models' working intervals ("HH:MM")
CREATE TABLE ELBELORPpsSchichtplan (
    Mandant smallint NOT NULL,
    PlanId varchar(255) NOT NULL,
    PlanTag datetime NOT NULL,
    Schichtmodell varchar(255) NULL,
    PRIMARY KEY (Mandant, PlanId, PlanTag)
)
GO
CREATE TABLE ELBELORPpsSchichtmodelleIntervalle (
    Mandant smallint NOT NULL,
    Schichtmodellnummer varchar(255) NOT NULL,
    Intervallbeginn varchar(5) NOT NULL,
    Intervallende varchar(5) NULL,
    PRIMARY KEY (Mandant, Schichtmodellnummer, Intervallbeginn)
)
GO
-- 086 Data/LagerbewegungenData.cs l.39, Helper/LagerbuchungHelper.cs l.25; 078 Helpers/PpsRueckmeldungenHelper.cs l.97
-- (RNZ-13, RNZ-19): the batches of a stock-place booking
CREATE TABLE ELBELORLagerplatzbuchungenChargen (
    Mandant smallint NOT NULL,
    BuchungsID int NOT NULL,
    Charge varchar(50) NOT NULL,
    Menge decimal(19,6) NULL,
    PRIMARY KEY (Mandant, BuchungsID, Charge)
)
GO
-- 086 Data/ChargenMhdProtokollData.cs l.33/35 (RNZ-20, macro ChargeVerfallsdatumAendern): the log of expiry-date changes
CREATE TABLE dalnoViaMHDProtokoll (
    Mandant smallint NOT NULL,
    AenderungsID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(50) NULL,
    Kommentar varchar(max) NULL,
    Bearbeiter varchar(128) NULL,
    PRIMARY KEY (Mandant, AenderungsID)
)
GO
-- 088 Data/PpsFaBelegeData.cs l.35, Data/PpsRessourcenData.cs l.39 (RNZ-24); 063 MenuEtikettendruckManager.cs l.703/720
-- (Sortierung1/2): the values of an article variant
CREATE TABLE ELBELORVariantenAuspraegungen (
    Mandant smallint NOT NULL,
    AuspraegungID int NOT NULL,
    Auspraegung1 varchar(255) NULL,
    Auspraegung2 varchar(255) NULL,
    Sortierung1 int NULL,
    Sortierung2 int NULL,
    PRIMARY KEY (Mandant, AuspraegungID)
)
GO
-- 108 DataAccess/BelegZuordnung/BelegZuordnungPpsData.cs l.281/294 (ZK-07): the kinds of demand causers
CREATE TABLE ELBELORBedarfverursachertypen (
    VerursacherTyp smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    PRIMARY KEY (VerursacherTyp)
)
GO
-- 015 InventurHelper.vb l.466 (VMDE-07, article count list with a value limit): the valuation rates (ELBELORArtikel.Bewertungssatz)
CREATE TABLE ELBELORBewertungssaetze (
    Mandant smallint NOT NULL,
    Kennung varchar(255) NOT NULL,
    Prozentsatz decimal(19,6) NULL,
    PRIMARY KEY (Mandant, Kennung)
)
GO
-- 015 SqlMdeBelegConverter.vb l.152 (VMDE-01, release of a subcontracting FA to purchasing), 030 Helper/BelegHelper.cs l.469:
-- the purchase orders of subcontracted production orders
CREATE TABLE ELBELORPpsFfBestellmengen (
    Mandant smallint NOT NULL,
    VorID int NULL,
    VorPosID int NOT NULL,
    BelIDFA int NOT NULL,
    BelIdBestellung int NULL,
    BelPosIdBestellung int NULL,
    Ressourcenartikel varchar(255) NULL,
    RessAuspraegungId int NULL,
    PRIMARY KEY (Mandant, VorPosID, BelIDFA)
)
GO
-- 030 Helper/BelegHelper.cs l.1920 (CORE-20, transform of a sales document of a project): the projects' invoice status
CREATE TABLE ELBELORProjekte (
    Mandant smallint NOT NULL,
    Projektnummer varchar(255) NOT NULL,
    StatusRechnung smallint NULL,
    PRIMARY KEY (Mandant, Projektnummer)
)
GO
-- 056 Data/TextbausteineData.cs l.160 (EKL-01, mail of an account-article rule): the placeholders of a text-block class
CREATE TABLE ELBELORTextbausteinePlatzhalter (
    Klasse smallint NOT NULL,
    Platzhalter varchar(255) NOT NULL,
    Wert varchar(255) NULL,
    PRIMARY KEY (Klasse, Platzhalter)
)
GO
-- 015 MdeBuildAbfBelege.Transform.vb l.353/466, MdeBuildAbfBelege.SaveValidation.vb l.71, MdeBuildAbf.SaveValidation.vb l.42, AbfBelegData.vb l.35 (VMDE-03,
-- surcharges of the process / of the source document): the surcharge types
CREATE TABLE ELBELORZuschlagsarten (
    Mandant smallint NOT NULL,
    ZuschlagID int NOT NULL,
    Zuschlagsart varchar(255) NULL,
    PRIMARY KEY (Mandant, ZuschlagID)
)
GO
-- 015 AbfBelegData.vb l.22 (via BelegeTable)/l.129, MdeBuildAbfBelege.SaveValidation.vb l.28 (VMDE-03): the surcharges of a sales document
CREATE TABLE KHKVKBelegeZuschlaege (
    Mandant smallint NOT NULL,
    BelID int NOT NULL,
    ZuschlagID int NOT NULL,
    Zuschlag decimal(19,6) NULL,
    ZuschlagIntern decimal(19,6) NULL,
    AbWert decimal(19,6) NULL,
    Steuercode smallint NULL,
    Steuerbetrag decimal(19,6) NULL,
    VorPosID int NULL,
    Sortierung smallint NULL,
    Erloescode smallint NULL,
    Sachkonto varchar(255) NULL,
    Steuerklasse smallint NULL,
    Steuerperiode int NULL,
    PRIMARY KEY (Mandant, BelID, ZuschlagID)
)
GO
-- 056 Data/GelangensbestaetigungData.cs l.98/102 (EKL-05 with serial numbers): the serial numbers of sales document positions
CREATE TABLE KHKVKBelegePositionenSerienNr (
    Mandant smallint NOT NULL,
    BelPosID int NOT NULL,
    Seriennummer varchar(50) NOT NULL,
    PRIMARY KEY (Mandant, BelPosID, Seriennummer)
)
GO
-- 086 Data/AbfBelegeData.cs l.196/298/426 (RNZ-13 deep load: purchase and sales references of a batch): the stock places of
-- the sales positions, as KHKEKBelegePositionenLager; a kit part's places carry its BelPosStID (0: the position itself)
CREATE VIEW KHKVKBelegePositionenLager AS SELECT * FROM ELBELORVKBelegePositionenLager
GO
-- 122 SyncItemsDefinition.cs l.70 / VariantenItem.cs (MdeNext sync): the variant definitions the device copies
CREATE TABLE ELBELORVarianten (
    Variante varchar(255) NOT NULL,
    Mandant smallint NOT NULL,
    Bezeichnung varchar(255) NULL,
    Auspraegungen smallint NULL,
    BezAuspraegung1 varchar(255) NULL,
    BezAuspraegung2 varchar(255) NULL,
    [Timestamp] rowversion NULL,
    PRIMARY KEY (Variante, Mandant)
)
GO
