-- User fields of the pallet code (026 Extensions.ToPalettenConfig): pallet label, units, packing scheme on the article,
-- weights on the article variant (USysClassFields rows; the columns are in stubs/RenlarexHost/ErpSchema.sql). Load before pal-seed.sql.
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PalettenetikettName', 1, 'PalettenetikettName', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PalettenetikettDrucker', 1, 'PalettenetikettDrucker', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PalettenetikettAnzahl', 3, 'PalettenetikettAnzahl', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PalettenetikettName2', 1, 'PalettenetikettName2', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PalettenetikettDrucker2', 1, 'PalettenetikettDrucker2', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PalettenetikettAnzahl2', 3, 'PalettenetikettAnzahl2', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PalettenetikettNameVk', 1, 'PalettenetikettNameVk', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PalettenetikettDruckerVk', 1, 'PalettenetikettDruckerVk', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PalettenetikettAnzahlVk', 3, 'PalettenetikettAnzahlVk', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_VaterpalettenEtikettBericht', 1, 'VaterpalettenEtikettBericht', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_VaterpalettenEtikettDrucker', 1, 'VaterpalettenEtikettDrucker', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_VaterpalettenEtikettAnzahl', 3, 'VaterpalettenEtikettAnzahl', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_VaterpalettenEtikettLadungstraeger', 1, 'VaterpalettenEtikettLadungstraeger', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_EANPalette', 1, 'EANPalette', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_EANUnterVP', 1, 'EANUnterVP', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_EANHandelseinheit', 1, 'EANHandelseinheit', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_NVENummernkreis', 1, 'NVENummernkreis', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_VPVKUmrechnung', 6, 'VPVKUmrechnung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_UmrechnungPaletteVerbraucherVP', 6, 'UmrechnungPaletteVerbraucherVP', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_CUinVKME', 6, 'CUinVKME', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_UmrechnungHandelseinheit', 6, 'UmrechnungHandelseinheit', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_UmrechnungVerbrauchereinheit', 7, 'UmrechnungVerbrauchereinheit', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MengeartHandelseinheit', 2, 'MengeartHandelseinheit', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_MengeartVerbrauchereinheit', 2, 'MengeartVerbrauchereinheit', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_VerbraucherEinheitME', 1, 'VerbraucherEinheitME', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_PaletteMengeIstAenderbar', 4, 'PaletteMengeIstAenderbar', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_StckLage', 2, 'StckLage', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_Lagen', 2, 'Lagen', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Artikel', 'USER_LageHoehe', 6, 'LageHoehe', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('ArtikelVarianten', 'USER_GewichtBasisNetto', 6, 'GewichtBasisNetto', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('ArtikelVarianten', 'USER_GewichtBasisBrutto', 6, 'GewichtBasisBrutto', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('ArtikelVarianten', 'USER_GewichtLMENetto', 6, 'GewichtLMENetto', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('ArtikelVarianten', 'USER_GewichtLMEBrutto', 6, 'GewichtLMEBrutto', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('ArtikelVarianten', 'USER_GewichtVKNetto', 6, 'GewichtVKNetto', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('ArtikelVarianten', 'USER_GewichtVKBrutto', 6, 'GewichtVKBrutto', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('ArtikelVarianten', 'USER_GewichtVPNetto', 6, 'GewichtVPNetto', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('ArtikelVarianten', 'USER_GewichtVPBrutto', 6, 'GewichtVPBrutto', 255, -1, 0, 0, 0)
GO
