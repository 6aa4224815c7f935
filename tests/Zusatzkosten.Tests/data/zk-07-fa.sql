-- ZK-07 (on top of zk-seed.sql): capture session 7 (freight of December) and two production orders of A-100,
-- caused by a sales order (type 0) and by stock (type 2)
INSERT INTO ELBELORBedarfverursachertypen (VerursacherTyp, Bezeichnung) VALUES (0, 'Verkaufsauftrag'), (2, 'Lager')
GO
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, Artikelnummer, AuspraegungID, Matchcode, Bezeichnung1, Projekt, Verursachertyp, Sollmenge, IstBeendet, Aktiv)
VALUES (5201, 1, 'A-100', 0, 'A100', 'Artikel A', 'PRJ-1', 0, 10, 0, -1),
       (5202, 1, 'A-100', 0, 'A100', 'Artikel A', NULL, 2, 20, 0, -1)
GO
INSERT INTO abaTmpZusatzkostenBelegZrdngPpsSitzungen (Mandant, Sitzung, Bezeichnung, Benutzer, Datum, Erfassungsart, BelID, BelPosID, Kostenart, GesamtpreisEW, EwWkz, EwNks)
VALUES (1, 7, 'Fracht Dezember', 'sa', '2026-12-18', 4100, 2, 1, 'FRACHT', 150, 'EUR', 2)
GO
