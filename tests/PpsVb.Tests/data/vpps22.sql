-- Company 1 for the rough production plan VPPS-07/08 (022), on top of vpps10.sql: work place AP1 (capacity 40 a week) is
-- shown in the plan of user sa; FA 1001/1002 (P-100) start in week 51 of 2026. Article P-100 packs 5 to a pallet.
UPDATE ELBELORPpsArbeitsplaetze SET USER_Verpackungslinie = 'L1', USER_IstAnzeigeGrobplanZulaessig = -1, USER_Kapazitaet = 40 WHERE Mandant = 1 AND Arbeitsplatznummer = 'AP1'
GO
UPDATE ELBELORArtikel SET USER_VPVKUmrechnung = 5 WHERE Mandant = 1 AND Artikelnummer = 'P-100'
GO
UPDATE ELBELORPpsFaBelege SET USER_Reihenfolge = BelID - 1000 WHERE Mandant = 1 AND BelID IN (1001, 1002)
GO
INSERT INTO abaPpsGrobplanKonfigurationAnzeige (Mandant, UserName, Arbeitsplatznummer, Verpackungslinie, AnzeigeGrobplan, AnzeigeGrundproduktion) VALUES (1, 'sa', 'AP1', 'L1', -1, -1)
GO
-- the operations MONT of both orders run at work place AP1
UPDATE ELBELORPpsFaBelegePositionen SET RessourceNummerAg = 'AP1' WHERE Mandant = 1 AND RessourceTyp = 'AG' AND BelID IN (1001, 1002)
GO
-- AP1 works to shift plan SP1: one early shift (06:00–14:00, 8 hours) on Monday to Friday of week 51
UPDATE ELBELORPpsArbeitsplaetze SET Schichtplannummer = 'SP1' WHERE Mandant = 1 AND Arbeitsplatznummer = 'AP1'
GO
INSERT INTO ELBELORPpsSchichtmodelleIntervalle (Mandant, Schichtmodellnummer, Intervallbeginn, Intervallende) VALUES (1, 'FS', '06:00', '14:00')
GO
INSERT INTO ELBELORPpsSchichtplan (Mandant, PlanId, PlanTag, Schichtmodell) VALUES (1, 'SP1', '2026-12-14', 'FS'), (1, 'SP1', '2026-12-15', 'FS'), (1, 'SP1', '2026-12-16', 'FS'), (1, 'SP1', '2026-12-17', 'FS'), (1, 'SP1', '2026-12-18', 'FS')
GO
