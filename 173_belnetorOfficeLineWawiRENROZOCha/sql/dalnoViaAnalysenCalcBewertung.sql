-- Rating of a measured value of an article characteristic (173 ChargenAnalysenSql.RecalcBewertungCommand after each save of an
-- analysis, 025 chargeAnalyseData.GetAnalysemerkmalBewertung): the Bewertung of the first rating row of the article's
-- characteristic (abaArtikelAnalysenMerkmaleBew, by ID) whose operator (none: =) and value the actual value meets; numbers
-- and dates by all operators, texts by equality. NULL when no row is met or no actual value is given. @Sollwert is not read.
CREATE PROCEDURE dalnoViaAnalysenCalcBewertung @Mandant smallint, @Artikelnummer varchar(255), @AuspraegungID int, @MerkmalID int,
    @Istwert sql_variant = NULL, @Sollwert sql_variant = NULL, @returnvalue decimal(21,8) = NULL OUTPUT
AS
BEGIN
    SET @returnvalue = NULL
    SELECT TOP 1 @returnvalue = Bewertung FROM abaArtikelAnalysenMerkmaleBew
     WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND MerkmalID = @MerkmalID
       AND ((WertNum IS NOT NULL AND ((ISNULL(Operator, '=') = '=' AND @Istwert = WertNum) OR (Operator = '<' AND @Istwert < WertNum)
                OR (Operator = '<=' AND @Istwert <= WertNum) OR (Operator = '>' AND @Istwert > WertNum)
                OR (Operator = '>=' AND @Istwert >= WertNum) OR (Operator = '<>' AND @Istwert <> WertNum)))
         OR (WertDate IS NOT NULL AND ((ISNULL(Operator, '=') = '=' AND @Istwert = WertDate) OR (Operator = '<' AND @Istwert < WertDate)
                OR (Operator = '<=' AND @Istwert <= WertDate) OR (Operator = '>' AND @Istwert > WertDate)
                OR (Operator = '>=' AND @Istwert >= WertDate) OR (Operator = '<>' AND @Istwert <> WertDate)))
         OR (WertText IS NOT NULL AND ISNULL(Operator, '=') = '=' AND @Istwert = WertText))
     ORDER BY ID
END
GO
