-- Company data for 138/162 batch and serial records (VRNZ-16, VRNZ-17): user fields of the classes Charge and Seriennummer.
ALTER TABLE abaSeriennummern ADD USER_Bemerkung varchar(255) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Seriennummer', 'USER_Bemerkung', 10, 'Bemerkung', 255, -1, 0, 0, 0)
GO
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, Langtext, Verfallsdatum, USER_ChargeExtern) VALUES (1, 'K-100', 0, 'CH-1', 'Erste Charge', '2027-06-30', 'EXT-1')
GO
INSERT INTO abaSeriennummern (Mandant, Artikelnummer, AuspraegungId, Seriennummer, Langtext, Charge, USER_Bemerkung) VALUES (1, 'K-100', 0, 'SN-1', 'Erstes Geraet', 'CH-1', 'neu')
GO
