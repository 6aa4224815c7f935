-- Company data for the batch-cost jobs (050/179; CHK-01 … CHK-07): the user fields of the batch (ELBELORChargen) that hold
-- its costs and prices, as the ERP defines them (USysClassFields + column).
ALTER TABLE ELBELORChargen ADD USER_EK decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_EK', 5, 'EK', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenArbeitsplatz decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenArbeitsplatz', 5, 'KostenArbeitsplatz', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenArbeitsplatzGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenArbeitsplatzGesamt', 5, 'KostenArbeitsplatzGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenArbeitsplatzLohn decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenArbeitsplatzLohn', 5, 'KostenArbeitsplatzLohn', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenArbeitsplatzLohnGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenArbeitsplatzLohnGesamt', 5, 'KostenArbeitsplatzLohnGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenMaterial decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenMaterial', 5, 'KostenMaterial', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenMaterialGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenMaterialGesamt', 5, 'KostenMaterialGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenKosten decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenKosten', 5, 'KostenKosten', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenKostenGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenKostenGesamt', 5, 'KostenKostenGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenFremdfertigung decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenFremdfertigung', 5, 'KostenFremdfertigung', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenFremdfertigungGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenFremdfertigungGesamt', 5, 'KostenFremdfertigungGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenStillStand decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenStillStand', 5, 'KostenStillStand', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenStillStandGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenStillStandGesamt', 5, 'KostenStillStandGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenStillStandLohn decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenStillStandLohn', 5, 'KostenStillStandLohn', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenStillStandLohnGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenStillStandLohnGesamt', 5, 'KostenStillStandLohnGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenVerschnitt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenVerschnitt', 5, 'KostenVerschnitt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenVerschnittGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenVerschnittGesamt', 5, 'KostenVerschnittGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenWerkzeug decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenWerkzeug', 5, 'KostenWerkzeug', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenWerkzeugGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenWerkzeugGesamt', 5, 'KostenWerkzeugGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenGesamt', 5, 'KostenGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_Fertigungsmenge decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Fertigungsmenge', 5, 'Fertigungsmenge', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_ArbeitsplatzAnzahlStunden decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_ArbeitsplatzAnzahlStunden', 5, 'ArbeitsplatzAnzahlStunden', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_ArbeitsplatzAnzahlStundenGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_ArbeitsplatzAnzahlStundenGesamt', 5, 'ArbeitsplatzAnzahlStundenGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_StillstandAnzahlStunden decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_StillstandAnzahlStunden', 5, 'StillstandAnzahlStunden', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_StillstandAnzahlStundenGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_StillstandAnzahlStundenGesamt', 5, 'StillstandAnzahlStundenGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_PreisLager decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_PreisLager', 5, 'PreisLager', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_PreisVK decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_PreisVK', 5, 'PreisVK', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_PreisEK decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_PreisEK', 5, 'PreisEK', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_PreisDifferenz decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_PreisDifferenz', 5, 'PreisDifferenz', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_Zusatzkosten decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_Zusatzkosten', 5, 'Zusatzkosten', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_ZusatzkostenGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_ZusatzkostenGesamt', 5, 'ZusatzkostenGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenManuell decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenManuell', 5, 'KostenManuell', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_KostenManuellGesamt decimal(19,6) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_KostenManuellGesamt', 5, 'KostenManuellGesamt', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_IstKostenGeaendert smallint NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_IstKostenGeaendert', 1, 'IstKostenGeaendert', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_IstKostenManuell smallint NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_IstKostenManuell', 1, 'IstKostenManuell', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORChargen ADD USER_FaBelID int NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('Charge', 'USER_FaBelID', 4, 'FaBelID', 255, -1, 0, 0, 0)
GO
-- the document-type fields of the batch price (179 BelegPos_Save): mode (0 none, 1 overwrite, 2 only a price of 0, 3 calculated)
-- and the document type whose batches are the basis (empty/AKT: the position's own)
ALTER TABLE ELBELORVKBelegarten ADD USER_ChargenpreisModus smallint NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('VKBelegart', 'USER_ChargenpreisModus', 3, 'ChargenpreisModus', 255, -1, 0, 0, 0)
GO
ALTER TABLE ELBELORVKBelegarten ADD USER_ChargenpreisBasisBelegart varchar(255) NULL
GO
INSERT INTO USysClassFields (Class, Field, Type, Description, Size, Nullable, Locked, Readonly, ComboBoxMode) VALUES ('VKBelegart', 'USER_ChargenpreisBasisBelegart', 10, 'ChargenpreisBasisBelegart', 255, -1, 0, 0, 0)
GO
