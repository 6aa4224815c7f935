-- Supplier rating by batch analyses (086 LiefBewertung; macros LieferBewertung* of 087, LieferantenbewertungJob of 094).
-- Written from its callers: LiefBewertungData deletes and reads the rows of one connection (ConnId), runs
-- dalnoViaAnalysenPrepareLieferantenBewertung with its 21 parameters by position, then copies the A/B/C grade of the
-- chosen function (SUM: …NachChargen, MAX/MIN/AVG: …NachChargenMax/Min/Avg) to ELBELORKontokorrent.USER_CharAnaLiefBewertung
-- and to dalnoViaLieferantbewertungTracking (one row per supplier and day).
-- What the procedure computes, for one connection and company, within the filters given (NULL = open):
-- * one row per purchase document (KHKEKBelege) batch (KHKEKBelegePositionenChargen) characteristic: the batch's first
--   analysis (dalnoViaAnalysen without repetition) of each characteristic with its rating. Documents flagged
--   USER_CharAnaLiefBewertungIgnore and documents dated before the supplier's USER_CharAnaLiefBewertungAbDatum stay out.
-- * the rating: where 088's value ranges of the article's characteristic exist (abaArtikelAnalysenMerkmaleBew, BewModus 1),
--   the analysis's stored Bewertung, else the Bewertung of the first range the numeric actual value meets (as
--   dalnoViaAnalysenCalcBewertung); the stages BewStufeA/B/C are the highest, the mean and the lowest rating of the ranges.
--   Without ranges (BewModus 0) the tolerance rates it: 1 within, 0 outside (IstAusserToleranz), stages 1, 0.5, 0.
--   Analyses not rated (no value) are dropped.
-- * per document and per document batch (tdalnoViaAnalysenLieferantenBewertungValues): number of characteristics, point sum
--   and mean rating.
-- * per supplier: documents and batches, point sum and min/max/avg of the single ratings; points per document and per
--   batch (…NachBelegen/…NachChargen) with min/max/avg of the documents' and batches' mean ratings.
-- * the grades: a figure at or above the supplier's A stage is 'A', at or above its B stage 'B', else 'C'. Points per
--   document/batch are set against the sum of the stages, the min/max/avg figures against the mean stage.
GO
CREATE TABLE tdalnoViaAnalysenLieferantenBewertung (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConnId int NULL,
    Mandant smallint NOT NULL,
    A0Empfaenger varchar(20) NULL,
    A0Matchcode varchar(50) NULL,
    BelID int NOT NULL,
    Belegkennzeichen varchar(3) NULL,
    Belegart varchar(50) NULL,
    Belegjahr smallint NULL,
    Belegnummer int NULL,
    Belegdatum datetime NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NOT NULL,
    ArtikelBezeichnung1 varchar(255) NULL,
    Charge varchar(255) NULL,
    abaArtikelCharge varchar(255) NULL,
    Verfallsdatum datetime NULL,
    AnalysenReferenz varchar(255) NULL,
    AnalysenReferenzBezeichnung varchar(255) NULL,
    MerkmalID int NOT NULL,
    MerkmalBezeichnung varchar(255) NULL,
    MerkmalGruppe int NULL,
    GruppeBezeichnung varchar(255) NULL,
    IstAusserToleranz smallint NULL,
    Bewertung decimal(21,8) NULL,
    ME varchar(50) NULL,
    BewStufeA decimal(21,8) NULL,
    BewStufeB decimal(21,8) NULL,
    BewStufeC decimal(21,8) NULL,
    BewModus smallint NULL,
    AnzahlBelegChargen int NULL,
    AnzahlBelegeGesamt int NULL,
    AnzahlChargenGesamt int NULL,
    AnzahlLieferantBelege int NULL,
    AnzahlLieferantChargen int NULL,
    SumBewertungPktLieferant decimal(21,8) NULL,
    SumBewertungPktLieferantMin decimal(21,8) NULL,
    SumBewertungPktLieferantMax decimal(21,8) NULL,
    SumBewertungPktLieferantAvg decimal(21,8) NULL,
    BewertungLieferantNachBelegen decimal(21,8) NULL,
    BewertungLieferantNachBelegenMin decimal(21,8) NULL,
    BewertungLieferantNachBelegenMax decimal(21,8) NULL,
    BewertungLieferantNachBelegenAvg decimal(21,8) NULL,
    BewertungLieferantNachChargen decimal(21,8) NULL,
    BewertungLieferantNachChargenMin decimal(21,8) NULL,
    BewertungLieferantNachChargenMax decimal(21,8) NULL,
    BewertungLieferantNachChargenAvg decimal(21,8) NULL,
    BewertungABCLieferantNachBelegen varchar(1) NULL,
    BewertungABCLieferantNachBelegenMin varchar(1) NULL,
    BewertungABCLieferantNachBelegenMax varchar(1) NULL,
    BewertungABCLieferantNachBelegenAvg varchar(1) NULL,
    BewertungABCLieferantNachChargen varchar(1) NULL,
    BewertungABCLieferantNachChargenMin varchar(1) NULL,
    BewertungABCLieferantNachChargenMax varchar(1) NULL,
    BewertungABCLieferantNachChargenAvg varchar(1) NULL
)
GO
-- Per connection: one row per rated document (Charge NULL) and per rated document batch.
CREATE TABLE tdalnoViaAnalysenLieferantenBewertungValues (
    ConnId int NULL,
    Mandant smallint NOT NULL,
    A0Empfaenger varchar(20) NULL,
    BelID int NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL,
    AnzahlMerkmale int NULL,
    SumBewertung decimal(21,8) NULL,
    AvgBewertung decimal(21,8) NULL
)
GO
-- The grade of a supplier per day (SaveTracking).
CREATE TABLE dalnoViaLieferantbewertungTracking (
    Mandant smallint NOT NULL,
    Kto varchar(20) NOT NULL,
    Bewertung varchar(1) NULL,
    Datum datetime NOT NULL
)
GO
CREATE PROCEDURE dalnoViaAnalysenPrepareLieferantenBewertung @connectionId int, @Mandant smallint,
    @LieferantVon varchar(20) = NULL, @LieferantBis varchar(20) = NULL, @LieferantengruppeVon varchar(20) = NULL, @LieferantengruppeBis varchar(20) = NULL,
    @PeriodeVon int = NULL, @PeriodeBis int = NULL, @ArtikelVon varchar(255) = NULL, @ArtikelBis varchar(255) = NULL, @AuspraegungId int = NULL,
    @ArtikelGruppeVon varchar(20) = NULL, @ArtikelGruppeBis varchar(20) = NULL, @ArtikelgruppeTempSelectKey varchar(255) = NULL,
    @ChargeVon varchar(255) = NULL, @ChargeBis varchar(255) = NULL, @VerfallsdatumVon datetime = NULL, @VerfallsdatumBis datetime = NULL,
    @ErstelltDatumVon datetime = NULL, @ErstelltDatumBis datetime = NULL, @EKBelegBelId int = NULL
AS
BEGIN
    INSERT INTO tdalnoViaAnalysenLieferantenBewertung (ConnId, Mandant, A0Empfaenger, A0Matchcode, BelID, Belegkennzeichen, Belegart, Belegjahr,
        Belegnummer, Belegdatum, Artikelnummer, AuspraegungID, ArtikelBezeichnung1, Charge, abaArtikelCharge, Verfallsdatum, AnalysenReferenz,
        AnalysenReferenzBezeichnung, MerkmalID, MerkmalBezeichnung, MerkmalGruppe, GruppeBezeichnung, IstAusserToleranz, Bewertung, ME,
        BewStufeA, BewStufeB, BewStufeC, BewModus)
    SELECT @connectionId, b.Mandant, b.A0Empfaenger, k.Matchcode, b.BelID, b.Belegkennzeichen, b.Belegart, b.Belegjahr,
        b.Belegnummer, b.Belegdatum, p.Artikelnummer, p.AuspraegungID, p.Bezeichnung1, pc.Charge, c.abaArtikelCharge, c.Verfallsdatum, a.AnalysenReferenz,
        a.AnalysenReferenzBezeichnung, a.MerkmalID, ISNULL(m.Bezeichnung, a.Bezeichnung), a.MerkmalGruppe, g.Bezeichnung, a.IstAusserToleranz,
        ISNULL(a.Bewertung, (SELECT TOP 1 r.Bewertung FROM abaArtikelAnalysenMerkmaleBew r
            WHERE r.Mandant = a.Mandant AND r.Artikelnummer = a.Artikelnummer AND r.AuspraegungID = a.AuspraegungID AND r.MerkmalID = a.MerkmalID
              AND ((ISNULL(r.Operator, '=') = '=' AND a.IstwertNum = r.WertNum) OR (r.Operator = '<' AND a.IstwertNum < r.WertNum)
                OR (r.Operator = '<=' AND a.IstwertNum <= r.WertNum) OR (r.Operator = '>' AND a.IstwertNum > r.WertNum)
                OR (r.Operator = '>=' AND a.IstwertNum >= r.WertNum) OR (r.Operator = '<>' AND a.IstwertNum <> r.WertNum))
            ORDER BY r.ID)), p.Mengeneinheit,
        (SELECT MAX(r.Bewertung) FROM abaArtikelAnalysenMerkmaleBew r WHERE r.Mandant = a.Mandant AND r.Artikelnummer = a.Artikelnummer AND r.AuspraegungID = a.AuspraegungID AND r.MerkmalID = a.MerkmalID),
        (SELECT AVG(r.Bewertung) FROM abaArtikelAnalysenMerkmaleBew r WHERE r.Mandant = a.Mandant AND r.Artikelnummer = a.Artikelnummer AND r.AuspraegungID = a.AuspraegungID AND r.MerkmalID = a.MerkmalID),
        (SELECT MIN(r.Bewertung) FROM abaArtikelAnalysenMerkmaleBew r WHERE r.Mandant = a.Mandant AND r.Artikelnummer = a.Artikelnummer AND r.AuspraegungID = a.AuspraegungID AND r.MerkmalID = a.MerkmalID),
        CASE WHEN EXISTS (SELECT 1 FROM abaArtikelAnalysenMerkmaleBew r WHERE r.Mandant = a.Mandant AND r.Artikelnummer = a.Artikelnummer AND r.AuspraegungID = a.AuspraegungID AND r.MerkmalID = a.MerkmalID) THEN 1 ELSE 0 END
    FROM KHKEKBelege b
    INNER JOIN ELBELORKontokorrent k ON k.Mandant = b.Mandant AND k.Kto = b.A0Empfaenger
    INNER JOIN KHKEKBelegePositionen p ON p.Mandant = b.Mandant AND p.BelID = b.BelID
    INNER JOIN KHKEKBelegePositionenChargen pc ON pc.Mandant = p.Mandant AND pc.BelPosID = p.BelPosID
    INNER JOIN dalnoViaAnalysen a ON a.Mandant = p.Mandant AND a.Artikelnummer = p.Artikelnummer AND a.AuspraegungID = p.AuspraegungID AND a.Charge = pc.Charge
    LEFT JOIN KHKChargen c ON c.Mandant = p.Mandant AND c.Artikel = p.Artikelnummer AND c.AuspraegungId = p.AuspraegungID AND c.Charge = pc.Charge
    LEFT JOIN KHKArtikel ar ON ar.Mandant = p.Mandant AND ar.Artikelnummer = p.Artikelnummer
    LEFT JOIN ELBELORArtikelgruppen ag ON ag.Mandant = ar.Mandant AND ag.Artikelgruppe = ar.Artikelgruppe
    LEFT JOIN abaAnalysenMerkmale m ON m.Mandant = a.Mandant AND m.MerkmalID = a.MerkmalID
    LEFT JOIN ELBELORGruppen g ON g.Mandant = a.Mandant AND g.Typ = 1250203801 AND g.Gruppe = CONVERT(varchar(20), a.MerkmalGruppe)
    WHERE b.Mandant = @Mandant AND ISNULL(b.USER_CharAnaLiefBewertungIgnore, 0) = 0 AND ISNULL(a.WiederholungsID, 0) = 0
      AND (k.USER_CharAnaLiefBewertungAbDatum IS NULL OR b.Belegdatum >= k.USER_CharAnaLiefBewertungAbDatum)
      AND (@LieferantVon IS NULL OR b.A0Empfaenger >= @LieferantVon) AND (@LieferantBis IS NULL OR b.A0Empfaenger <= @LieferantBis)
      AND (@LieferantengruppeVon IS NULL OR k.Gruppe >= @LieferantengruppeVon) AND (@LieferantengruppeBis IS NULL OR k.Gruppe <= @LieferantengruppeBis)
      AND (@PeriodeVon IS NULL OR b.Periode >= @PeriodeVon) AND (@PeriodeBis IS NULL OR b.Periode <= @PeriodeBis)
      AND (@ArtikelVon IS NULL OR p.Artikelnummer >= @ArtikelVon) AND (@ArtikelBis IS NULL OR p.Artikelnummer <= @ArtikelBis)
      AND (@AuspraegungId IS NULL OR p.AuspraegungID = @AuspraegungId)
      AND (@ArtikelGruppeVon IS NULL OR ar.Artikelgruppe >= @ArtikelGruppeVon) AND (@ArtikelGruppeBis IS NULL OR ar.Artikelgruppe <= @ArtikelGruppeBis)
      AND (@ArtikelgruppeTempSelectKey IS NULL OR ag.TempSelectKey LIKE @ArtikelgruppeTempSelectKey + '%')
      AND (@ChargeVon IS NULL OR pc.Charge >= @ChargeVon) AND (@ChargeBis IS NULL OR pc.Charge <= @ChargeBis)
      AND (@VerfallsdatumVon IS NULL OR c.Verfallsdatum >= @VerfallsdatumVon) AND (@VerfallsdatumBis IS NULL OR c.Verfallsdatum <= @VerfallsdatumBis)
      AND (@ErstelltDatumVon IS NULL OR c.USER_ErstelltDatum >= @ErstelltDatumVon) AND (@ErstelltDatumBis IS NULL OR c.USER_ErstelltDatum <= @ErstelltDatumBis)
      AND (@EKBelegBelId IS NULL OR b.BelID = @EKBelegBelId);

    UPDATE tdalnoViaAnalysenLieferantenBewertung SET BewStufeA = 1, BewStufeB = 0.5, BewStufeC = 0,
        Bewertung = CASE WHEN IstAusserToleranz = 0 THEN 1 WHEN IstAusserToleranz <> 0 THEN 0 END
    WHERE Mandant = @Mandant AND ConnId = @connectionId AND BewModus = 0;

    DELETE FROM tdalnoViaAnalysenLieferantenBewertung WHERE Mandant = @Mandant AND ConnId = @connectionId AND Bewertung IS NULL;

    INSERT INTO tdalnoViaAnalysenLieferantenBewertungValues (ConnId, Mandant, A0Empfaenger, BelID, AnzahlMerkmale, SumBewertung, AvgBewertung)
    SELECT ConnId, Mandant, A0Empfaenger, BelID, COUNT(*), SUM(Bewertung), AVG(Bewertung) FROM tdalnoViaAnalysenLieferantenBewertung
    WHERE Mandant = @Mandant AND ConnId = @connectionId GROUP BY ConnId, Mandant, A0Empfaenger, BelID;

    INSERT INTO tdalnoViaAnalysenLieferantenBewertungValues (ConnId, Mandant, A0Empfaenger, BelID, Artikelnummer, AuspraegungID, Charge, AnzahlMerkmale, SumBewertung, AvgBewertung)
    SELECT ConnId, Mandant, A0Empfaenger, BelID, Artikelnummer, AuspraegungID, Charge, COUNT(*), SUM(Bewertung), AVG(Bewertung) FROM tdalnoViaAnalysenLieferantenBewertung
    WHERE Mandant = @Mandant AND ConnId = @connectionId GROUP BY ConnId, Mandant, A0Empfaenger, BelID, Artikelnummer, AuspraegungID, Charge;

    UPDATE tdalnoViaAnalysenLieferantenBewertung SET
        AnzahlBelegChargen = (SELECT COUNT(*) FROM tdalnoViaAnalysenLieferantenBewertungValues v WHERE v.Mandant = @Mandant AND v.ConnId = @connectionId
            AND v.A0Empfaenger = tdalnoViaAnalysenLieferantenBewertung.A0Empfaenger AND v.BelID = tdalnoViaAnalysenLieferantenBewertung.BelID AND v.Charge IS NOT NULL),
        AnzahlBelegeGesamt = (SELECT COUNT(*) FROM tdalnoViaAnalysenLieferantenBewertungValues v WHERE v.Mandant = @Mandant AND v.ConnId = @connectionId AND v.Charge IS NULL),
        AnzahlChargenGesamt = (SELECT COUNT(*) FROM tdalnoViaAnalysenLieferantenBewertungValues v WHERE v.Mandant = @Mandant AND v.ConnId = @connectionId AND v.Charge IS NOT NULL)
    WHERE Mandant = @Mandant AND ConnId = @connectionId;

    UPDATE t SET t.AnzahlLieferantBelege = s.Belege, t.AnzahlLieferantChargen = s.Chargen,
        t.BewertungLieferantNachBelegenMin = s.BelegMin, t.BewertungLieferantNachBelegenMax = s.BelegMax, t.BewertungLieferantNachBelegenAvg = s.BelegAvg,
        t.BewertungLieferantNachChargenMin = s.ChargeMin, t.BewertungLieferantNachChargenMax = s.ChargeMax, t.BewertungLieferantNachChargenAvg = s.ChargeAvg
    FROM tdalnoViaAnalysenLieferantenBewertung t
    INNER JOIN (SELECT A0Empfaenger, SUM(CASE WHEN Charge IS NULL THEN 1 ELSE 0 END) AS Belege, SUM(CASE WHEN Charge IS NULL THEN 0 ELSE 1 END) AS Chargen,
            MIN(CASE WHEN Charge IS NULL THEN AvgBewertung END) AS BelegMin, MAX(CASE WHEN Charge IS NULL THEN AvgBewertung END) AS BelegMax,
            AVG(CASE WHEN Charge IS NULL THEN AvgBewertung END) AS BelegAvg, MIN(CASE WHEN Charge IS NULL THEN NULL ELSE AvgBewertung END) AS ChargeMin,
            MAX(CASE WHEN Charge IS NULL THEN NULL ELSE AvgBewertung END) AS ChargeMax, AVG(CASE WHEN Charge IS NULL THEN NULL ELSE AvgBewertung END) AS ChargeAvg
        FROM tdalnoViaAnalysenLieferantenBewertungValues WHERE Mandant = @Mandant AND ConnId = @connectionId GROUP BY A0Empfaenger) s ON s.A0Empfaenger = t.A0Empfaenger
    WHERE t.Mandant = @Mandant AND t.ConnId = @connectionId;

    UPDATE t SET t.SumBewertungPktLieferant = s.Pkt, t.SumBewertungPktLieferantMin = s.PktMin, t.SumBewertungPktLieferantMax = s.PktMax,
        t.SumBewertungPktLieferantAvg = s.PktAvg, t.BewertungLieferantNachBelegen = s.Pkt * 1.0 / t.AnzahlLieferantBelege,
        t.BewertungLieferantNachChargen = s.Pkt * 1.0 / t.AnzahlLieferantChargen,
        t.BewertungABCLieferantNachBelegen = CASE WHEN s.Pkt >= s.SumA THEN 'A' WHEN s.Pkt >= s.SumB THEN 'B' ELSE 'C' END,
        t.BewertungABCLieferantNachChargen = CASE WHEN s.Pkt >= s.SumA THEN 'A' WHEN s.Pkt >= s.SumB THEN 'B' ELSE 'C' END,
        t.BewertungABCLieferantNachBelegenMin = CASE WHEN t.BewertungLieferantNachBelegenMin >= s.AvgA THEN 'A' WHEN t.BewertungLieferantNachBelegenMin >= s.AvgB THEN 'B' ELSE 'C' END,
        t.BewertungABCLieferantNachBelegenMax = CASE WHEN t.BewertungLieferantNachBelegenMax >= s.AvgA THEN 'A' WHEN t.BewertungLieferantNachBelegenMax >= s.AvgB THEN 'B' ELSE 'C' END,
        t.BewertungABCLieferantNachBelegenAvg = CASE WHEN t.BewertungLieferantNachBelegenAvg >= s.AvgA THEN 'A' WHEN t.BewertungLieferantNachBelegenAvg >= s.AvgB THEN 'B' ELSE 'C' END,
        t.BewertungABCLieferantNachChargenMin = CASE WHEN t.BewertungLieferantNachChargenMin >= s.AvgA THEN 'A' WHEN t.BewertungLieferantNachChargenMin >= s.AvgB THEN 'B' ELSE 'C' END,
        t.BewertungABCLieferantNachChargenMax = CASE WHEN t.BewertungLieferantNachChargenMax >= s.AvgA THEN 'A' WHEN t.BewertungLieferantNachChargenMax >= s.AvgB THEN 'B' ELSE 'C' END,
        t.BewertungABCLieferantNachChargenAvg = CASE WHEN t.BewertungLieferantNachChargenAvg >= s.AvgA THEN 'A' WHEN t.BewertungLieferantNachChargenAvg >= s.AvgB THEN 'B' ELSE 'C' END
    FROM tdalnoViaAnalysenLieferantenBewertung t
    INNER JOIN (SELECT A0Empfaenger, SUM(Bewertung) AS Pkt, MIN(Bewertung) AS PktMin, MAX(Bewertung) AS PktMax, AVG(Bewertung) AS PktAvg,
            SUM(BewStufeA) AS SumA, SUM(BewStufeB) AS SumB, AVG(BewStufeA) AS AvgA, AVG(BewStufeB) AS AvgB
        FROM tdalnoViaAnalysenLieferantenBewertung WHERE Mandant = @Mandant AND ConnId = @connectionId GROUP BY A0Empfaenger) s ON s.A0Empfaenger = t.A0Empfaenger
    WHERE t.Mandant = @Mandant AND t.ConnId = @connectionId;
END
GO
