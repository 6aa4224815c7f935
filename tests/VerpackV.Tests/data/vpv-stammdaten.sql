-- VPV-04 master data of the packaging regulation (Mandant 1): disposal companies, ingredients, groups.
DELETE FROM abaVerpackVerordnungEntsorger WHERE Mandant = 1;
INSERT INTO abaVerpackVerordnungEntsorger (Mandant, Entsorger, Bezeichnung, Kommentar, Aktiv) VALUES (1, 'GRUENPUNKT', 'Duales System Grün', 'Testdaten', -1);
INSERT INTO abaVerpackVerordnungEntsorger (Mandant, Entsorger, Bezeichnung, Kommentar, Aktiv) VALUES (1, 'ALTENTS', 'Altentsorger', NULL, 0);
DELETE FROM abaVerpackVerordnungInhaltsstoffe WHERE Mandant = 1;
INSERT INTO abaVerpackVerordnungInhaltsstoffe (Mandant, Inhaltsstoff, Bezeichnung, Aktiv) VALUES (1, 'PAPIER', 'Papier/Pappe/Karton', -1);
INSERT INTO abaVerpackVerordnungInhaltsstoffe (Mandant, Inhaltsstoff, Bezeichnung, Aktiv) VALUES (1, 'KUNST', 'Kunststoff', -1);
DELETE FROM abaVerpackVerordnungGruppen WHERE Mandant = 1;
INSERT INTO abaVerpackVerordnungGruppen (Mandant, Gruppe, Bezeichnung, Aktiv) VALUES (1, 'KARTON', 'Versandkarton', -1);
-- company periods January/February 2026 (PeriodenHelper.GetPerioden)
DELETE FROM ELBELORMandantenPerioden WHERE Mandant = 1 AND Jahr = 2026;
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende) VALUES (1, 2026001, 2026, 1, '2026-01-01', '2026-01-31');
INSERT INTO ELBELORMandantenPerioden (Mandant, PeriodeGesamt, Jahr, Periode, Beginn, Ende) VALUES (1, 2026002, 2026, 2, '2026-02-01', '2026-02-28');
