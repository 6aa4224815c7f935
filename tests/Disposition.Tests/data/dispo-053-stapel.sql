-- DISPO-03 (delete, on top of dispo-seed.sql, dispo-052-seed.sql, dispo-053-seed.sql): planning stack ST-7 with two
-- lines of A-7 and B-7; line 701 is caused by a sales position (Dispositionsart 0) and by a production order (1); stack
-- ST-8 keeps its line and its causer
INSERT INTO ELBELORDispoStapel (Mandant, Stapelkennung, Stapeltyp, Bestelltermin) VALUES (1, 'ST-7', 0, '2026-12-21'), (1, 'ST-8', 0, '2026-12-28')
GO
INSERT INTO ELBELORDispostapelPositionen (Mandant, ID, Stapelkennung, Artikelnummer, AuspraegungID, Lieferant, Menge, MengeBasis, Bestelltermin)
VALUES (1, 701, 'ST-7', 'A-7', 0, 'L-1', 10, 10, '2026-12-21'), (1, 702, 'ST-7', 'B-7', 0, 'L-1', 5, 5, '2026-12-21'), (1, 801, 'ST-8', 'A-7', 0, 'L-1', 3, 3, '2026-12-28')
GO
INSERT INTO ELBELORDispoStapelPositionenVerursacher (Mandant, Verursachertyp, DispoPosID, DispoPosTyp, VerursacherID, VerursacherSubID, MengeBasis, Dispositionsart)
VALUES (1, 1, 701, 0, 5001, 0, 10, 0), (1, 2, 701, 0, 6001, 0, 2, 1), (1, 1, 801, 0, 5002, 0, 3, 0)
GO
