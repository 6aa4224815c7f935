-- Seed for the conditions' GARRITIX and RealTimeData jobs (KOND-05, 06, 08 … 13), after konditionen-seed.sql: the user
-- field "sort the conditions" of the document types (the service calls read it), the stored conditions of invoice
-- 4801 removed (the document events store them anew), and the TAN counter of the conditions at 41.
UPDATE ELBELORVKBelegarten SET USER_IstKonditionenSortieren = 0 WHERE Kennzeichen = 'VRE'
GO
DELETE FROM abaKondVKBelPos WHERE Mandant = 1 AND BelId = 4801
GO
DELETE FROM USysTan WHERE Mandant = 1 AND Name = 'abakonditionen'
GO
INSERT INTO USysTan (Name, Mandant, Wert) VALUES ('abakonditionen', 1, 41)
GO
