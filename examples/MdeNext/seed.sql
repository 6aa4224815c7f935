-- Example data of the MdeNext app run (examples/MdeNext), loaded after tests/MdeNextServer.Tests/seed.sql:
-- the tables the app copies into its local database (122 SyncItemsDefinition) join the sync definition,
-- so that login, workstation and document-type choice find their rows on the device.
-- The app asks for the sync definition of app "mde" (SettingsService.AppName).
INSERT INTO abaSyncDefinition (AppId, AppName, AppVersion) VALUES (2, 'mde', '1.0')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeFarben')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaArtikelEAN')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaArtikelKundenRestlaufzeiten')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaAustauschArtikel')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaEigenschaften')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaLadungstraeger')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegarten')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegartenArtikel')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegartenMessages')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegartenUser')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegartenUserFields')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegartenUserFavoriten')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelege')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegeLadungstraeger')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegePositionen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegePositionenReferenz')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegePositionenReferenzCh')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegePositionenReferenzChAnalysen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegePositionenReferenzPal')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegePositionenReferenzSn')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMDEGeraete')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeGrundlagen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeIVLagerplaetze')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeRueckMeldungen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeUser')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaPaletten')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaPalettenLadungstraeger')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaPalettenPos')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaPalettenPosChargen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaPalettenPosSerienNr')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaPalettenSperrgruende')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaSysMessages')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaSysStrings')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaTransporteinheiten')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORAdressen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORArtikel')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORArtikelLieferant')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORArtikelVarianten')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORChargen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORGruppen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'KHKIVBelege')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORKontokorrent')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORLagerorte')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORLagerplaetze')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORMandanten')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORMitarbeiter')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORPpsArbeitsplaetze')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORPpsArtikelSplit')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORPpsStillstandsbegruendungen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORVarianten')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORVariantenAnzeigeTexte')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'USysClassFields')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'USysUserdefinedGroups')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'ELBELORMandantenPerioden')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegartenAnzeigeGruppen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeArbeitsplaetze')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaDictionary')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegeBilder')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegePositionenLadungstraeger')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegePositionenReferenzCollis')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMdeBelegePositionenReferenzPalCollis')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaTmpMDEGescanntePositionen')
GO
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaDictionaryLanguages')
GO
-- The device user's password and a tile group with a stock-movement type (into a bin, no target document).
UPDATE abaMdeUser SET Password = 'geheim' WHERE UserName = 'mde1'
GO
INSERT INTO abaMdeBelegartenAnzeigeGruppen (ID, Mandant, Matchcode, FarbeIdHex, SymbolTyp, AnzeigeIndex, Aktiv) VALUES (1, 1, 'Lager', '#FF0000', 0, 1, -1)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus)
VALUES ('UM', 'Einlagerung', -1, 1, 0, -1, 1, 3, 0)
GO
UPDATE abaMdeBelegarten SET AnzeigeGruppe = 1 WHERE Kennzeichen = 'WE'
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'UM', 'mde1', 'AP1', -1)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'WE', 'mde1', 'AP1', -1)
GO
UPDATE ELBELORLagerorte SET Aktiv = -1 WHERE Mandant = 1 AND Lagerkennung = 'HL'
GO
-- units of measure on the device (the colli count reads the package unit's kind there)
INSERT INTO abaSyncDefinitionTables (AppId, TableName) VALUES (2, 'abaMengeneinheiten')
GO
INSERT INTO abaMengeneinheiten (ME, IstGewichtseinheit, Umrechungsfaktor) VALUES ('Krt', 0, 1)
GO
-- the ERP user field the app shows as memo of an article (PositionInfoMemoViewModel reads it)
UPDATE ELBELORArtikel SET Lagerfuehrung = -1 WHERE Mandant = 1 AND Artikelnummer = 'A-100'
GO
