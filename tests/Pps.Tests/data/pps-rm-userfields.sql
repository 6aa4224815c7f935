-- CORE-41 on the host runner (after vpps10.sql, pps-seed.sql): the user fields of feedback 77 in batch runs 3 and 2, and
-- of feedback 78: `garritix PPS_RUECKMELDUNG_UPDATE|PPS_RUECKMELDUNG_LOESCHEN Rm.RueckmeldungsHandle=77 Rm.BatchHandle=3`
INSERT INTO abaPpsRueckmeldungenUserFields (Mandant, RueckmeldungID, BatchID, USER_ErfassungsTyp, USER_IstRuesten, USER_BatchId)
VALUES (1, 77, 3, 2, -1, 3), (1, 77, 2, 1, 0, 2), (1, 78, 3, 2, 0, 3)
GO
