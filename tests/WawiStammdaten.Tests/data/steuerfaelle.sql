-- Seed for the Steuerfälle jobs (STF-01 … STF-05), on top of tests/Telrirel.Tests/data/telrirel-seed.sql: the order
-- confirmation VK BelID 1 (customer D100) ships from the German warehouse to Austria; a tax case for that route and one
-- for deliveries within Germany.
UPDATE ELBELORVKBelege SET A0Land = 'AT', A1Land = 'AT', USER_Abgangsort = 'LAGER-DE' WHERE Mandant = 1 AND BelID = 1
GO
UPDATE ELBELORVKBelegePositionen SET Steuercode = 1 WHERE Mandant = 1 AND BelID = 1
GO
INSERT INTO abaSteuerfaelle (Mandant, Abgangsort, RELand, LiefLand, Besteuerung, IGSteuerfreiText)
VALUES (1, 'LAGER-DE', 'AT', 'AT', 2, 'Steuerfreie innergemeinschaftliche Lieferung'),
       (1, 'LAGER-DE', 'D', 'D', 1, NULL)
GO
