-- ZK-07 (assignment of costs to production orders), on top of the zk seeds: production orders 6001 for 40 x A-100
-- and 6002 for 20 x A-100 (neither finished) and the PPS assignment session 5 of goods receipt 2, position 401 (freight).
INSERT INTO ELBELORPpsFaBelege (BelID, Mandant, StrukturID, Belegjahr, Belegnummer, Artikelnummer, Bezeichnung1, Matchcode, Sollmenge, Fertigungmenge, Istmenge, Sollstarttermin, Sollendtermin, IstBegonnen, IstBeendet, AuspraegungID, PlatzID, Fertigungsart, Aktiv, IstEingelastet, Projekt, Verursachertyp)
VALUES (6001, 1, 0, 2026, 6001, 'A-100', 'Schraube M8', 'SCHRAUBE', 40, 40, 0, '2026-12-18', '2026-12-22', 0, 0, 0, 0, 'EF', -1, -1, '', 0),
       (6002, 1, 0, 2026, 6002, 'A-100', 'Schraube M8', 'SCHRAUBE', 20, 20, 0, '2026-12-19', '2026-12-23', 0, 0, 0, 0, 'EF', -1, -1, '', 0);
INSERT INTO abaTmpZusatzkostenBelegZrdngPpsSitzungen (Mandant, Sitzung, Bezeichnung, Benutzer, Datum, Erfassungsart, BelID, BelPosID, Artikelnummer, AuspraegungId, Kostenart, KostenartBezeichnung, EwWkz, EwNks)
VALUES (1, 5, 'EEW 2 Pos.1: A-100', 'sa', '2026-12-19', 8000, 2, 401, 'A-100', 0, 'FRACHT', 'Fracht', 'EUR', 2);
