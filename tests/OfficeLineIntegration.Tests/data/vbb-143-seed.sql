-- Seed for the jobs of 143 (VBB-09, VBB-10) on company 1: report print mode Excel (40039 = -1), document print mode
-- 2 (40029), and two own settings in abaEigenschaften: property 500 for all areas ('*') and for area 'LAGER'.
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 40039, 0, '*', '-1')
GO
INSERT INTO ELBELORMandanten (Mandant, Eigenschaft, Jahr, PartnerId, Wert) VALUES (1, 40029, 0, '*', '2')
GO
INSERT INTO abaEigenschaften (Mandant, Typ, Eigenschaft, Bereich, Datentyp, Cache, Wert, Bezeichnung) VALUES (1, 0, 500, '*', 0, -1, 'alle', 'Testwert')
GO
INSERT INTO abaEigenschaften (Mandant, Typ, Eigenschaft, Bereich, Datentyp, Cache, Wert, Bezeichnung) VALUES (1, 0, 500, 'LAGER', 0, -1, 'lager', 'Testwert Lager')
GO
