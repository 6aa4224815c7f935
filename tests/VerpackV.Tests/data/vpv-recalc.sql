-- VPV-03 / TASK-16: one unprocessed recalculation row (sales, period 2026001) for article VPV-100.
DELETE FROM abaVerpackVerordnungRecalc WHERE Mandant = 1;
INSERT INTO abaVerpackVerordnungRecalc (Mandant, Erfassungsart, Periode, Artikelnummer, AuspraegungID, Charge, ErstelltAm, VerarbeitetStatus, Kto, A0Land, A1Land, Liefertermin, Menge, GesamtpreisInternEW)
VALUES (1, 4000, 2026001, 'VPV-100', 0, NULL, '2026-01-15', 0, 'D10000', 'DE', 'DE', '2026-01-15', 10, 25);
-- article VPV-100 holds 120 g paper, valid in 2026; paper is counted in DE
DELETE FROM abaVerpackVerordnungInhaltsstoffeArtikel WHERE Mandant = 1;
INSERT INTO abaVerpackVerordnungInhaltsstoffeArtikel (Mandant, Artikelnummer, AuspraegungID, Inhaltsstoff, GueltigVon, GueltigBis, MengeInGramm, Vererbung) VALUES (1, 'VPV-100', 0, 'PAPIER', '2026-01-01', '2026-12-31', 120, -1);
DELETE FROM abaVerpackVerordnungInhaltsstoffeLaender WHERE Mandant = 1;
INSERT INTO abaVerpackVerordnungInhaltsstoffeLaender (Mandant, Inhaltsstoff, Land, GueltigVon, GueltigBis, StatistikMode) VALUES (1, 'PAPIER', 'DE', '2026-01-01', '2026-12-31', 0);
-- group KARTON: 85 g paper per piece, article VPV-100 inherits it
DELETE FROM abaVerpackVerordnungGruppenArtikel WHERE Mandant = 1;
INSERT INTO abaVerpackVerordnungGruppenArtikel (Mandant, Gruppe, Artikelnummer, AuspraegungID, GueltigVon, GueltigBis, Vererbung) VALUES (1, 'KARTON', 'VPV-100', 0, '2026-01-01', '2026-12-31', -1);
DELETE FROM abaVerpackVerordnungGruppenInhaltsstoffe WHERE Mandant = 1;
INSERT INTO abaVerpackVerordnungGruppenInhaltsstoffe (Mandant, Gruppe, Inhaltsstoff, GueltigVon, GueltigBis, MengeInGramm) VALUES (1, 'KARTON', 'PAPIER', '2026-01-01', '2026-12-31', 85);
