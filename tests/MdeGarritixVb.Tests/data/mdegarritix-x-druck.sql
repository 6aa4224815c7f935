-- Print processes of MDE document type KOS (mdegarritix-x-vk.sql): 7301 for every target document, 7302 for delivery
-- notes VVA in form variant B; standard print control (40029 = 1) with process 7301 printing in automatic mode (2),
-- 7302 only by hand (1).
DELETE FROM abaMdeBelegartenDruckprozesse WHERE Kennzeichen = 'KOS'
GO
INSERT INTO abaMdeBelegartenDruckprozesse (Kennzeichen, BelegkennzeichenOL, TypBelegkennzeichenOL, Formularvariante, Druckprozess) VALUES ('KOS', '*', 0, '*', 7301)
GO
INSERT INTO abaMdeBelegartenDruckprozesse (Kennzeichen, BelegkennzeichenOL, TypBelegkennzeichenOL, Formularvariante, Druckprozess) VALUES ('KOS', 'VVA', 0, 'B', 7302)
GO
DELETE FROM ELBELORDruckprozesseDruckbelege WHERE Druckprozess IN (7301, 7302)
GO
INSERT INTO ELBELORDruckprozesseDruckbelege (Druckprozess, Typ, Druckbeleg, Druckindex, Warten, Exemplare, Druckmodus) VALUES (7301, 1, 1, 1, 0, 1, 2)
GO
INSERT INTO ELBELORDruckprozesseDruckbelege (Druckprozess, Typ, Druckbeleg, Druckindex, Warten, Exemplare, Druckmodus) VALUES (7302, 1, 1, 1, 0, 1, 1)
GO
DELETE FROM ELBELORMandanten WHERE Mandant = 1 AND Eigenschaft = 40029
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert, Cache) VALUES (1, 40029, 0, '*', '1', 0)
GO
