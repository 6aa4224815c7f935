-- User fields of the pallet labelling (090): batch template of a production order for label requests, labelling state,
-- work place and printer of an order (USysClassFields rows; the columns are in stubs/RenlarexHost/ErpSchema.sql). Load after pal-userfields.sql.
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('PpsFaBelege', 'USER_ChargePalVorlage', 1, 'ChargePalVorlage', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('PpsFaBelege', 'USER_StatusVEEtikettierung', 3, 'StatusVEEtikettierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('PpsFaBelege', 'USER_ArbeitsplatzVEEtikettierung', 1, 'ArbeitsplatzVEEtikettierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('PpsFaBelege', 'USER_DruckerVEEtikettierung', 1, 'DruckerVEEtikettierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('PpsFaBelege', 'USER_FALetztesMHD', 4, 'FALetztesMHD', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('PpsFaBelege', 'USER_MengeHandelseinheitVEEtikettierung', 2, 'MengeHandelseinheitVEEtikettierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('PpsFaBelegePositionen', 'USER_DruckerVEEtikettierung', 1, 'DruckerVEEtikettierung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('PpsArbeitsplaetze', 'USER_DruckerVEEtikettierung', 1, 'DruckerVEEtikettierung', 255, -1, 0, 0, 0)
GO
