-- Users of the login/user-settings tests (UserJobTests): usr1 logs in by badge (auto login) and is
-- logged off by force after a minute idle; usr2 changes its password; a second workstation.
INSERT INTO abaMdeUser (UserName, Description, Password, Aktiv, Kartennummer, AutoAnmeldungModus, AutoAbmeldungModus, AutoAbmeldungMinutes, Sprache)
VALUES ('usr1', 'Badge user', 'pw-usr1', -1, 'card-usr1', 1, 2, 1, 'de-DE')
GO
INSERT INTO abaMdeUser (UserName, Description, Password, Aktiv, AutoAnmeldungModus, AutoAbmeldungModus, AutoAbmeldungMinutes, Sprache)
VALUES ('usr2', 'Password user', 'alt-usr2', -1, 0, 0, 0, 'de-DE')
GO
INSERT INTO abaMdeArbeitsplaetze (Mandant, Arbeitsplatz, Matchcode, Aktiv) VALUES (1, 'USR-AP2', 'Versand', -1)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'UM', 'usr1', 'AP1', -1)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'UM', 'usr2', 'AP1', -1)
GO
INSERT INTO abaMdeUser (UserName, Description, Password, Aktiv, AutoAnmeldungModus, AutoAbmeldungModus, AutoAbmeldungMinutes, Sprache)
VALUES ('usr3', 'Settings user', 'pw-usr3', -1, 0, 0, 0, 'de-DE')
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'UM', 'usr3', 'AP1', -1)
GO
-- a second tile group (switched on by the badge test: tile groups show for every user) with a type of usr1's own
INSERT INTO abaMdeBelegartenAnzeigeGruppen (ID, Mandant, Matchcode, FarbeIdHex, SymbolTyp, AnzeigeIndex, Aktiv) VALUES (91, 1, 'Versand', '#00FF00', 2, 2, 0)
GO
INSERT INTO abaMdeBelegarten (Kennzeichen, Bezeichnung, IstLagerbewegung, Bestandswirkung, IstSollBeleg, Aktiv, AnzeigeGruppe, MengeArt, MultiBelegModus)
VALUES ('USR', 'Umbuchung usr1', -1, 1, 0, -1, 91, 3, 0)
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'USR', 'usr1', 'AP1', -1)
GO
-- usr4: a badge without auto login (the password is still asked for); logged off idle only when it agrees
INSERT INTO abaMdeUser (UserName, Description, Password, Aktiv, Kartennummer, AutoAnmeldungModus, AutoAbmeldungModus, AutoAbmeldungMinutes, Sprache)
VALUES ('usr4', 'Badge and password', 'pw-usr4', -1, 'card-usr4', 0, 1, 5, 'de-DE')
GO
INSERT INTO abaMdeBelegartenUser (Mandant, Kennzeichen, UserName, Arbeitsplatz, Aktiv) VALUES (1, 'UM', 'usr4', 'AP1', -1)
GO
