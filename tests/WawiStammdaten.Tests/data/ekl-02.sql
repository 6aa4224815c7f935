-- EKL-02 (rule maintenance checks), after ekl.sql: mode 3 "Preispflege" needs rights; the database role KtoArtPflege may
-- change its rules, and the user sa is a member of that role (the SQL Server stand-in's sys.database_principals and
-- sys.database_role_members).
INSERT INTO abaKontoArtikelModus (Mandant, Modus, Bezeichnung, ErfassungZulaessig, ModusZulaessig, MitBerechtigungen, Aktiv)
VALUES (1, 3, 'Preispflege', -1, NULL, -1, -1)
GO
INSERT INTO abaKontoArtikelModusRechte (Mandant, Modus, BenutzerGruppe, Lesen, Aendern, Aktiv) VALUES (1, 3, 'KTOARTPFLEGE', -1, -1, -1)
GO
INSERT INTO sys.database_principals (principal_id, name, type, is_fixed_role) VALUES (5, 'sa', 'S', 0), (10, 'KtoArtPflege', 'R', 0), (16384, 'db_owner', 'R', 1)
GO
INSERT INTO sys.database_role_members (role_principal_id, member_principal_id) VALUES (10, 5), (16384, 5)
GO
