-- Seed for the cockpit's procedures (052/053 sql/abaProcDis.sql), on top of dispo-053-seed.sql: the flour's future stock
-- and plan (graph), the loaf's resource list holding 0.6 kg flour with the loaf's plan (where-used), the flour's issues
-- of December 2026 for the turnover priority, and the flour variant 1 with a proposal beside variant 0's order.
DELETE FROM abaDisLagerbestandZukunft WHERE Mandant = 1
GO
INSERT INTO abaDisLagerbestandZukunft (Mandant, Artikelnummer, AuspraegungID, Standort, Datum, MengeBasis) VALUES
 (1, 'D-100', 0, 'ohne', '2027-01-14', 175), (1, 'D-100', 0, 'ohne', '2027-01-15', 115)
GO
DELETE FROM abaDisPlan WHERE Mandant = 1
GO
INSERT INTO abaDisPlan (Mandant, Artikelnummer, AuspraegungId, Standort, Termin, MengeBasis) VALUES
 (1, 'D-100', 0, 'ohne', '2027-01-15', 60), (1, 'D-200', 0, 'ohne', '2027-01-19', 100)
GO
DELETE FROM abaDisRessListe WHERE Mandant = 1
GO
INSERT INTO abaDisRessListe (Mandant, Artikelnummer, AuspraegungIDKopf, Matchcode, Ressourcenummer, RessAuspraegungID, RessMatchcode, Menge, UmrechnungsFaktor, ResslistenEbene) VALUES
 (1, 'D-200', 0, 'Brot 1 kg', 'D-100', 0, 'Mehl', 0.6, 1, 1)
GO
INSERT INTO ELBELORDispoArtikel (Mandant, Artikelnummer, AuspraegungID, BelPosID, Type, Liefertermin, Menge) VALUES
 (1, 'D-100', 0, 502, 0, '2026-12-10', -500), (1, 'D-200', 0, 602, 0, '2026-12-11', -20)
GO
INSERT INTO abaDisArtikelStatistikBenutzer (ConnId, Mandant, Artikelnummer, AuspraegungID, Standort, Benutzer, Dispovorschlag, Disponieren, UmrechnungsfaktorEK, IstGeaendert) VALUES
 (1, 1, 'D-100', 1, 'ohne', 'sa', 75, 0, 25, 0)
GO
