-- DISPO-13 location mapping: company 1 plans at NORD (nothing kept yet), at SUED (SUED kept) and at 'ohne'
-- (nothing kept); company 2's row is not touched.
DELETE FROM abaDisStandortMapping
GO
INSERT INTO abaDisStandortMapping (Mandant, DisStandort, DisStandortKonfiguriert) VALUES
 (1, 'NORD', NULL),
 (1, 'SUED', 'SUED'),
 (1, 'ohne', NULL),
 (2, 'WEST', NULL)
GO
