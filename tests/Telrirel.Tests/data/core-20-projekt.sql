-- CORE-20 (on top of telrirel-seed.sql): process 1 belongs to project PRJ-7, whose invoicing is closed (StatusRechnung 1)
UPDATE ELBELORVKVorgaenge SET Projektnummer = 'PRJ-7' WHERE Mandant = 1 AND VorID = 1
GO
INSERT INTO ELBELORProjekte (Mandant, Projektnummer, StatusRechnung) VALUES (1, 'PRJ-7', 1)
GO
