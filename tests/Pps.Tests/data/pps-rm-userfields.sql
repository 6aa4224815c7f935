-- CORE-41 on the host runner (after vpps10.sql, pps-seed.sql): the user fields of feedback 77 in batch runs 3 and 2, and
-- of feedback 78: `garritix PPS_RUECKMELDUNG_UPDATE|PPS_RUECKMELDUNG_LOESCHEN Rm.RueckmeldungsHandle=77 Rm.BatchHandle=3`
INSERT INTO abaPpsRueckmeldungenUserFields (Mandant, RueckmeldungID, BatchID, USER_Bemerkung, USER_IstRuesten)
VALUES (1, 77, 3, 'Nacharbeit Linie 2', -1), (1, 77, 2, 'erste Meldung', 0), (1, 78, 3, 'andere Meldung', 0)
GO
