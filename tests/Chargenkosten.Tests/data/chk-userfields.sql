-- Company data for the batch-cost jobs (050/179; CHK-01 … CHK-07): the user fields of the batch (ELBELORChargen) that hold
-- its costs and prices, as the ERP registers them (USysClassFields; the columns are
-- in stubs/RenlarexHost/ErpSchema.sql).
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_EK', 5, 'EK', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenArbeitsplatz', 5, 'KostenArbeitsplatz', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenArbeitsplatzGesamt', 5, 'KostenArbeitsplatzGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenArbeitsplatzLohn', 5, 'KostenArbeitsplatzLohn', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenArbeitsplatzLohnGesamt', 5, 'KostenArbeitsplatzLohnGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenMaterial', 5, 'KostenMaterial', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenMaterialGesamt', 5, 'KostenMaterialGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenKosten', 5, 'KostenKosten', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenKostenGesamt', 5, 'KostenKostenGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenFremdfertigung', 5, 'KostenFremdfertigung', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenFremdfertigungGesamt', 5, 'KostenFremdfertigungGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenStillStand', 5, 'KostenStillStand', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenStillStandGesamt', 5, 'KostenStillStandGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenStillStandLohn', 5, 'KostenStillStandLohn', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenStillStandLohnGesamt', 5, 'KostenStillStandLohnGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenVerschnitt', 5, 'KostenVerschnitt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenVerschnittGesamt', 5, 'KostenVerschnittGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenWerkzeug', 5, 'KostenWerkzeug', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenWerkzeugGesamt', 5, 'KostenWerkzeugGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenGesamt', 5, 'KostenGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Fertigungsmenge', 5, 'Fertigungsmenge', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_ArbeitsplatzAnzahlStunden', 5, 'ArbeitsplatzAnzahlStunden', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_ArbeitsplatzAnzahlStundenGesamt', 5, 'ArbeitsplatzAnzahlStundenGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_StillstandAnzahlStunden', 5, 'StillstandAnzahlStunden', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_StillstandAnzahlStundenGesamt', 5, 'StillstandAnzahlStundenGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_PreisLager', 5, 'PreisLager', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_PreisVK', 5, 'PreisVK', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_PreisEK', 5, 'PreisEK', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_PreisDifferenz', 5, 'PreisDifferenz', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Zusatzkosten', 5, 'Zusatzkosten', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_ZusatzkostenGesamt', 5, 'ZusatzkostenGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenManuell', 5, 'KostenManuell', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenManuellGesamt', 5, 'KostenManuellGesamt', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_IstKostenGeaendert', 1, 'IstKostenGeaendert', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_IstKostenManuell', 1, 'IstKostenManuell', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_FaBelID', 4, 'FaBelID', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('VKBelegart', 'USER_ChargenpreisModus', 3, 'ChargenpreisModus', 255, -1, 0, 0, 0)
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('VKBelegart', 'USER_ChargenpreisBasisBelegart', 10, 'ChargenpreisBasisBelegart', 255, -1, 0, 0, 0)
GO
