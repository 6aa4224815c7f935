-- VPV-03 / TASK-16: one unprocessed recalculation row (sales, period 202601) for article VPV-100.
DELETE FROM abaVerpackVerordnungRecalc WHERE Mandant = 1;
INSERT INTO abaVerpackVerordnungRecalc (Mandant, Erfassungsart, Periode, Artikelnummer, AuspraegungID, Charge, ErstelltAm, VerarbeitetStatus, Kto, A0Land, A1Land, Menge, GesamtpreisInternEW)
VALUES (1, 0, 202601, 'VPV-100', 0, NULL, '2026-01-15', 0, 'D10000', 'DE', 'DE', 10, 25);
