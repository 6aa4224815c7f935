-- Whether the actual value of a batch analysis lies within its absolute tolerances (173 ChargenAnalysenSql.RefreshToleranzCommand
-- after each save; the caller keeps the opposite as IstAusserToleranz): -1 within (a missing bound does not limit), 0 outside,
-- NULL without a numeric or date actual value.
CREATE FUNCTION dalnoViaAnalysenGetInToleranz (@Mandant smallint, @AnalysenID int)
RETURNS smallint
AS
BEGIN
    RETURN (SELECT CASE
        WHEN IstwertNum IS NOT NULL THEN CASE WHEN (ToleranzAbsolutMinNum IS NULL OR IstwertNum >= ToleranzAbsolutMinNum)
                                                AND (ToleranzAbsolutMaxNum IS NULL OR IstwertNum <= ToleranzAbsolutMaxNum) THEN -1 ELSE 0 END
        WHEN IstwertDate IS NOT NULL THEN CASE WHEN (ToleranzAbsolutMinDate IS NULL OR IstwertDate >= ToleranzAbsolutMinDate)
                                                 AND (ToleranzAbsolutMaxDate IS NULL OR IstwertDate <= ToleranzAbsolutMaxDate) THEN -1 ELSE 0 END
        ELSE NULL END
        FROM dalnoViaAnalysen WHERE Mandant = @Mandant AND AnalysenID = @AnalysenID)
END
GO
