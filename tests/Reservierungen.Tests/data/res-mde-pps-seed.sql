-- RES-11 (017's MDE release of a production order), with vpps10.sql, res-fa-seed.sql and res-mde-seed.sql: the batch
-- CH-1 of the material M-200 that order 1001's material line 2001 has reserved (released)
INSERT INTO ELBELORChargen (Mandant, Artikel, AuspraegungId, Charge, abaFreigabeStatus) VALUES (1, 'M-200', 0, 'CH-1', 3);
