-- Company data for the RENROZO batch and serial-number jobs (024, 025, 027; RNZ-01 … RNZ-06, RNZ-11, RNZ-12).
-- The user fields the batch, serial and article code reads, as the ERP registers them (USysClassFields; the columns are
-- in stubs/RenlarexHost/ErpSchema.sql).
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_ErstelltDatum', 5, 'ErstelltDatum', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_ChargeExtern', 1, 'ChargeExtern', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_ChargeExternBemerkung', 1, 'ChargeExternBemerkung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_FaBelID', 3, 'FaBelID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Freigabedatum', 5, 'Freigabedatum', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_FreigegebenVon', 1, 'FreigegebenVon', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_IstFreigegeben', 4, 'IstFreigegeben', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_IstInaktiv', 4, 'IstInaktiv', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Kostenstelle', 1, 'Kostenstelle', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Kostentraeger', 1, 'Kostentraeger', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_MaschinenNr', 1, 'MaschinenNr', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Probenpalette', 1, 'Probenpalette', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_SchichtID', 3, 'SchichtID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Schichtnummer', 3, 'Schichtnummer', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Sperrgrund', 2, 'Sperrgrund', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_AuslieferterminHersteller', 5, 'AuslieferterminHersteller', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_AuslieferterminVerkaufsstelle', 5, 'AuslieferterminVerkaufsstelle', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_AuslieferterminZentrallager', 5, 'AuslieferterminZentrallager', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_ErstelltDatum', 5, 'ErstelltDatum', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_SerienNrExtern', 1, 'SerienNrExtern', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_SerienNrExternBemerkung', 1, 'SerienNrExternBemerkung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_FaBelID', 3, 'FaBelID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_Freigabedatum', 5, 'Freigabedatum', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_FreigegebenVon', 1, 'FreigegebenVon', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_IstFreigegeben', 4, 'IstFreigegeben', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_IstInaktiv', 4, 'IstInaktiv', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_Kostenstelle', 1, 'Kostenstelle', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_Kostentraeger', 1, 'Kostentraeger', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_MaschinenNr', 1, 'MaschinenNr', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_Probenpalette', 1, 'Probenpalette', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_SchichtID', 3, 'SchichtID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_Schichtnummer', 3, 'Schichtnummer', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_Sperrgrund', 2, 'Sperrgrund', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_ChargennummerRegel', 3, 'ChargennummerRegel', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_ChargenSonderregel', 1, 'ChargenSonderregel', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_ChargennummerPraefix', 1, 'ChargennummerPraefix', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_ChargennummerSuffix', 1, 'ChargennummerSuffix', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_ChargeSofortFreigeben', 4, 'ChargeSofortFreigeben', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MHDSonderregel', 1, 'MHDSonderregel', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_IstChargeOhneMHD', 4, 'IstChargeOhneMHD', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MHDVorlage', 5, 'MHDVorlage', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MHDME', 1, 'MHDME', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MHD', 3, 'MHD', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MHDMax', 3, 'MHDMax', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MHDaufWochentag', 2, 'MHDaufWochentag', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MHDaufTagImMonat', 2, 'MHDaufTagImMonat', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerRegel', 3, 'SeriennummerRegel', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerSonderregel', 1, 'SeriennummerSonderregel', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerPraefix', 1, 'SeriennummerPraefix', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerSuffix', 1, 'SeriennummerSuffix', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerSofortFreigeben', 4, 'SeriennummerSofortFreigeben', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_IstSeriennummerOhneMHD', 4, 'IstSeriennummerOhneMHD', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerMHDVorlage', 5, 'SeriennummerMHDVorlage', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerMHDME', 1, 'SeriennummerMHDME', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerMHD', 3, 'SeriennummerMHD', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerMHDMax', 3, 'SeriennummerMHDMax', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerMHDaufWochentag', 2, 'SeriennummerMHDaufWochentag', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerMHDaufTagImMonat', 2, 'SeriennummerMHDaufTagImMonat', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_SeriennummerMHDSonderregel', 1, 'SeriennummerMHDSonderregel', 255, -1, 0, 0, 0)
GO
