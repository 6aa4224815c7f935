-- Batch where-used trees of 025 (Wareneinsatz.WareneinsatzData, ChargenEmpfaengerData): the work tables and the fill procedures
GO
-- The receivers of a batch, per connection (ChargenEmpfaengerData)
CREATE TABLE tdalnoViaNachweis (
    ConId int NOT NULL,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Charge varchar(255) NULL
)
GO
-- The rows of a where-used job (WareneinsatzItem): the batch and its input batch (WE) side by side, ParentID the row above
-- (NULL on the first level), StrukturID the first-level row of the branch, Ebene from 1.
CREATE TABLE tAbaWareneinsatz (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    ConnID int NULL,
    JobID int NOT NULL,
    Modus smallint NULL,
    ParentID int NULL,
    StrukturID int NULL,
    Ebene int NULL,
    RootCharge varchar(255) NULL,
    RootSeriennummer varchar(255) NULL,
    AnzahlWE int NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Matchcode varchar(255) NULL,
    Charge varchar(255) NULL,
    Seriennummer varchar(255) NULL,
    Menge decimal(21,8) NULL,
    WEArtikelnummer varchar(255) NULL,
    WEAuspraegungID int NULL,
    WEMatchcode varchar(255) NULL,
    WECharge varchar(255) NULL,
    WESeriennummer varchar(255) NULL,
    WEMenge decimal(21,8) NULL,
    Bemerkungen varchar(4096) NULL,
    Datum datetime NULL,
    FABelID int NULL,
    Arbeitsplatznummer varchar(255) NULL,
    StatusBearbeiter varchar(255) NULL,
    StatusDatum datetime NULL,
    Source varchar(255) NULL,
    Herkunft varchar(255) NULL,
    abaFreigabeStatus smallint NULL,
    abaFreigabeStatusShow varchar(255) NULL,
    WareneinsatzID int NULL,
    MachineID varchar(255) NULL,
    WareneinsatzIdCharge int NULL,
    MachineIdCharge varchar(255) NULL,
    RueckmeldungID int NULL,
    AnzahlVE int NULL,
    ListVE varchar(4096) NULL,
    WERueckmeldungID int NULL,
    WEAnzahlVE int NULL,
    WEListVE varchar(4096) NULL,
    WEabaFreigabeStatus smallint NULL,
    WEabaFreigabeStatusShow varchar(255) NULL,
    Verfallsdatum datetime NULL,
    WEVerfallsdatum datetime NULL,
    Timestamp rowversion NULL
)
GO
-- Where a batch came from: its inputs recorded by hand (dalnoViaWareneinsatz, Herkunft Manuell) and, with @MitPps, the
-- material batches of the production orders that reported it finished (ELBELORPpsRueckmeldungen type 6 -> type 2, the
-- first @MaxAnzahlRueckmeldungen when above 0), one row per input batch (@Kumuliert 1: AnzahlWE counts its records) or per
-- record; then the same for every input batch one level deeper, up to @MaxEbene levels (0: no limit).
-- @WEFreigabeStatus (NULL: all) keeps the inputs of that release status; @MitPaletten, @UseFreigabeStatusRueckmeldung and
-- @IsDebug are not read; @Returnvalue is 0.
CREATE PROCEDURE abaWareneinsatzFillChargenWareneinsatzIn @ConnID int, @JobID int, @Modus smallint, @Mandant smallint,
    @Artikelnummer varchar(255), @AuspraegungID int, @Charge varchar(255), @RootCharge varchar(255), @Ebene int, @MaxEbene int,
    @ParentID int, @StrukturID int, @MitPps smallint, @MaxAnzahlRueckmeldungen int, @MitPaletten smallint, @WEFreigabeStatus smallint = NULL,
    @Kumuliert smallint = 0, @UseFreigabeStatusRueckmeldung smallint = 0, @IsDebug smallint = 0, @Returnvalue int = 0 OUTPUT
AS
BEGIN
    DECLARE @LastID int
    DECLARE @ID int
    DECLARE @NextEbene int
    DECLARE @Struktur int
    DECLARE @WEArtikel varchar(255)
    DECLARE @WEAuspraegung int
    DECLARE @WECharge varchar(255)
    SET @Returnvalue = 0
    IF @MaxEbene > 0 AND @Ebene >= @MaxEbene RETURN
    SET @NextEbene = @Ebene + 1
    SELECT @LastID = isnull(max(ID), 0) FROM tAbaWareneinsatz
    INSERT INTO tAbaWareneinsatz (Mandant, ConnID, JobID, Modus, ParentID, StrukturID, Ebene, RootCharge, AnzahlWE, Artikelnummer, AuspraegungID, Matchcode, Charge,
        WEArtikelnummer, WEAuspraegungID, WEMatchcode, WECharge, Bemerkungen, Datum, FABelID, Arbeitsplatznummer, StatusBearbeiter, StatusDatum, Source, Herkunft,
        WareneinsatzID, MachineID, abaFreigabeStatus, WEabaFreigabeStatus, Verfallsdatum, WEVerfallsdatum)
    SELECT @Mandant, @ConnID, @JobID, @Modus, nullif(@ParentID, 0), @StrukturID, @NextEbene, @RootCharge, count(*), @Artikelnummer, @AuspraegungID, min(a.Matchcode), @Charge,
        w.WEArtikelnummer, isnull(w.WEAuspraegungID, 0), min(wa.Matchcode), w.WECharge, min(w.Bemerkungen), min(w.Datum), min(w.FABelID), min(w.Arbeitsplatznummer), min(w.StatusBearbeiter), min(w.StatusDatum),
        'dalnoViaWareneinsatz', 'Manuell', CASE WHEN @Kumuliert = 1 THEN NULL ELSE min(w.WareneinsatzID) END, CASE WHEN @Kumuliert = 1 THEN NULL ELSE min(w.MachineID) END,
        min(c.abaFreigabeStatus), min(wc.abaFreigabeStatus), min(c.Verfallsdatum), min(wc.Verfallsdatum)
    FROM dalnoViaWareneinsatz w
    LEFT JOIN ELBELORChargen c ON c.Mandant = w.Mandant AND c.Artikel = w.Artikelnummer AND c.AuspraegungId = isnull(w.AuspraegungID, 0) AND c.Charge = w.Charge
    LEFT JOIN ELBELORChargen wc ON wc.Mandant = w.Mandant AND wc.Artikel = w.WEArtikelnummer AND wc.AuspraegungId = isnull(w.WEAuspraegungID, 0) AND wc.Charge = w.WECharge
    LEFT JOIN ELBELORArtikel a ON a.Mandant = w.Mandant AND a.Artikelnummer = w.Artikelnummer
    LEFT JOIN ELBELORArtikel wa ON wa.Mandant = w.Mandant AND wa.Artikelnummer = w.WEArtikelnummer
    WHERE w.Mandant = @Mandant AND w.Artikelnummer = @Artikelnummer AND isnull(w.AuspraegungID, 0) = @AuspraegungID AND w.Charge = @Charge
      AND (@WEFreigabeStatus IS NULL OR isnull(wc.abaFreigabeStatus, 0) = @WEFreigabeStatus)
    GROUP BY w.WEArtikelnummer, isnull(w.WEAuspraegungID, 0), w.WECharge, CASE WHEN @Kumuliert = 1 THEN '' ELSE w.MachineID + ':' + CAST(w.WareneinsatzID AS varchar(20)) END
    IF @MitPps <> 0
        INSERT INTO tAbaWareneinsatz (Mandant, ConnID, JobID, Modus, ParentID, StrukturID, Ebene, RootCharge, AnzahlWE, Artikelnummer, AuspraegungID, Matchcode, Charge, Menge,
            WEArtikelnummer, WEAuspraegungID, WEMatchcode, WECharge, WEMenge, Bemerkungen, Datum, FABelID, Arbeitsplatznummer, Source, Herkunft,
            RueckmeldungID, WERueckmeldungID, abaFreigabeStatus, WEabaFreigabeStatus, Verfallsdatum, WEVerfallsdatum)
        SELECT TOP (CASE WHEN @MaxAnzahlRueckmeldungen > 0 THEN @MaxAnzahlRueckmeldungen ELSE 2147483647 END)
            @Mandant, @ConnID, @JobID, @Modus, nullif(@ParentID, 0), @StrukturID, @NextEbene, @RootCharge, count(*), @Artikelnummer, @AuspraegungID, min(a.Matchcode), @Charge, sum(fc.Menge),
            m.Artikelnummer, isnull(m.AuspraegungID, 0), min(wa.Matchcode), mc.Charge, sum(mc.Menge), min(m.Meldung), min(m.DatumZeitStart), min(m.BelID), min(m.Arbeitsplatznummer),
            'ELBELORPpsRueckmeldungen', 'Material', CASE WHEN @Kumuliert = 1 THEN NULL ELSE min(f.RueckmeldungID) END, CASE WHEN @Kumuliert = 1 THEN NULL ELSE min(m.RueckmeldungID) END,
            min(c.abaFreigabeStatus), min(wc.abaFreigabeStatus), min(c.Verfallsdatum), min(wc.Verfallsdatum)
        FROM ELBELORPpsRueckmeldungen f
        INNER JOIN ELBELORPpsRueckmeldungenChargen fc ON fc.Mandant = f.Mandant AND fc.RueckmeldungID = f.RueckmeldungID
        INNER JOIN ELBELORPpsRueckmeldungen m ON m.Mandant = f.Mandant AND m.BelID = f.BelID AND m.Typ = 2
        INNER JOIN ELBELORPpsRueckmeldungenChargen mc ON mc.Mandant = m.Mandant AND mc.RueckmeldungID = m.RueckmeldungID
        LEFT JOIN ELBELORChargen c ON c.Mandant = f.Mandant AND c.Artikel = f.Artikelnummer AND c.AuspraegungId = isnull(f.AuspraegungID, 0) AND c.Charge = fc.Charge
        LEFT JOIN ELBELORChargen wc ON wc.Mandant = m.Mandant AND wc.Artikel = m.Artikelnummer AND wc.AuspraegungId = isnull(m.AuspraegungID, 0) AND wc.Charge = mc.Charge
        LEFT JOIN ELBELORArtikel a ON a.Mandant = f.Mandant AND a.Artikelnummer = f.Artikelnummer
        LEFT JOIN ELBELORArtikel wa ON wa.Mandant = m.Mandant AND wa.Artikelnummer = m.Artikelnummer
        WHERE f.Mandant = @Mandant AND f.Typ = 6 AND f.Artikelnummer = @Artikelnummer AND isnull(f.AuspraegungID, 0) = @AuspraegungID AND fc.Charge = @Charge
          AND (@WEFreigabeStatus IS NULL OR isnull(wc.abaFreigabeStatus, 0) = @WEFreigabeStatus)
        GROUP BY m.Artikelnummer, isnull(m.AuspraegungID, 0), mc.Charge, CASE WHEN @Kumuliert = 1 THEN 0 ELSE m.RueckmeldungID END
    UPDATE tAbaWareneinsatz SET StrukturID = ID WHERE ID > @LastID AND JobID = @JobID AND StrukturID = 0
    WHILE EXISTS (SELECT 1 FROM tAbaWareneinsatz WHERE ID > @LastID AND Mandant = @Mandant AND JobID = @JobID AND Ebene = @NextEbene AND isnull(ParentID, 0) = @ParentID)
    BEGIN
        SELECT TOP 1 @ID = ID, @Struktur = StrukturID, @WEArtikel = WEArtikelnummer, @WEAuspraegung = WEAuspraegungID, @WECharge = WECharge FROM tAbaWareneinsatz
            WHERE ID > @LastID AND Mandant = @Mandant AND JobID = @JobID AND Ebene = @NextEbene AND isnull(ParentID, 0) = @ParentID ORDER BY ID
        SET @LastID = @ID
        EXEC abaWareneinsatzFillChargenWareneinsatzIn @ConnID = @ConnID, @JobID = @JobID, @Modus = @Modus, @Mandant = @Mandant, @Artikelnummer = @WEArtikel,
            @AuspraegungID = @WEAuspraegung, @Charge = @WECharge, @RootCharge = @RootCharge, @Ebene = @NextEbene, @MaxEbene = @MaxEbene, @ParentID = @ID,
            @StrukturID = @Struktur, @MitPps = @MitPps, @MaxAnzahlRueckmeldungen = @MaxAnzahlRueckmeldungen, @MitPaletten = @MitPaletten,
            @WEFreigabeStatus = @WEFreigabeStatus, @Kumuliert = @Kumuliert, @UseFreigabeStatusRueckmeldung = @UseFreigabeStatusRueckmeldung, @IsDebug = @IsDebug
    END
END
GO
-- Where a batch went to: the batches that took it in by hand (dalnoViaWareneinsatz with it as WE batch) and, with @MitPps,
-- the batches finished on the production orders that used it as material (type 2 -> type 6); the batch stands in the WE
-- columns, its receiver in the plain ones; then the same for every receiver one level deeper, up to @MaxEbene levels.
-- @FMFreigabeStatus (NULL: all) keeps the receivers of that release status; the rest as the In procedure.
CREATE PROCEDURE abaWareneinsatzFillChargenWareneinsatzOut @ConnID int, @JobID int, @Modus smallint, @Mandant smallint,
    @Artikelnummer varchar(255), @AuspraegungID int, @Charge varchar(255), @RootCharge varchar(255), @Ebene int, @MaxEbene int,
    @ParentID int, @StrukturID int, @MitPps smallint, @MaxAnzahlRueckmeldungen int, @MitPaletten smallint, @FMFreigabeStatus smallint = NULL,
    @Kumuliert smallint = 0, @UseFreigabeStatusRueckmeldung smallint = 0, @IsDebug smallint = 0, @Returnvalue int = 0 OUTPUT
AS
BEGIN
    DECLARE @LastID int
    DECLARE @ID int
    DECLARE @NextEbene int
    DECLARE @Struktur int
    DECLARE @FMArtikel varchar(255)
    DECLARE @FMAuspraegung int
    DECLARE @FMCharge varchar(255)
    SET @Returnvalue = 0
    IF @MaxEbene > 0 AND @Ebene >= @MaxEbene RETURN
    SET @NextEbene = @Ebene + 1
    SELECT @LastID = isnull(max(ID), 0) FROM tAbaWareneinsatz
    INSERT INTO tAbaWareneinsatz (Mandant, ConnID, JobID, Modus, ParentID, StrukturID, Ebene, RootCharge, AnzahlWE, Artikelnummer, AuspraegungID, Matchcode, Charge,
        WEArtikelnummer, WEAuspraegungID, WEMatchcode, WECharge, Bemerkungen, Datum, FABelID, Arbeitsplatznummer, StatusBearbeiter, StatusDatum, Source, Herkunft,
        WareneinsatzID, MachineID, abaFreigabeStatus, WEabaFreigabeStatus, Verfallsdatum, WEVerfallsdatum)
    SELECT @Mandant, @ConnID, @JobID, @Modus, nullif(@ParentID, 0), @StrukturID, @NextEbene, @RootCharge, count(*), w.Artikelnummer, isnull(w.AuspraegungID, 0), min(a.Matchcode), w.Charge,
        @Artikelnummer, @AuspraegungID, min(wa.Matchcode), @Charge, min(w.Bemerkungen), min(w.Datum), min(w.FABelID), min(w.Arbeitsplatznummer), min(w.StatusBearbeiter), min(w.StatusDatum),
        'dalnoViaWareneinsatz', 'Manuell', CASE WHEN @Kumuliert = 1 THEN NULL ELSE min(w.WareneinsatzID) END, CASE WHEN @Kumuliert = 1 THEN NULL ELSE min(w.MachineID) END,
        min(c.abaFreigabeStatus), min(wc.abaFreigabeStatus), min(c.Verfallsdatum), min(wc.Verfallsdatum)
    FROM dalnoViaWareneinsatz w
    LEFT JOIN ELBELORChargen c ON c.Mandant = w.Mandant AND c.Artikel = w.Artikelnummer AND c.AuspraegungId = isnull(w.AuspraegungID, 0) AND c.Charge = w.Charge
    LEFT JOIN ELBELORChargen wc ON wc.Mandant = w.Mandant AND wc.Artikel = w.WEArtikelnummer AND wc.AuspraegungId = isnull(w.WEAuspraegungID, 0) AND wc.Charge = w.WECharge
    LEFT JOIN ELBELORArtikel a ON a.Mandant = w.Mandant AND a.Artikelnummer = w.Artikelnummer
    LEFT JOIN ELBELORArtikel wa ON wa.Mandant = w.Mandant AND wa.Artikelnummer = w.WEArtikelnummer
    WHERE w.Mandant = @Mandant AND w.WEArtikelnummer = @Artikelnummer AND isnull(w.WEAuspraegungID, 0) = @AuspraegungID AND w.WECharge = @Charge
      AND (@FMFreigabeStatus IS NULL OR isnull(c.abaFreigabeStatus, 0) = @FMFreigabeStatus)
    GROUP BY w.Artikelnummer, isnull(w.AuspraegungID, 0), w.Charge, CASE WHEN @Kumuliert = 1 THEN '' ELSE w.MachineID + ':' + CAST(w.WareneinsatzID AS varchar(20)) END
    IF @MitPps <> 0
        INSERT INTO tAbaWareneinsatz (Mandant, ConnID, JobID, Modus, ParentID, StrukturID, Ebene, RootCharge, AnzahlWE, Artikelnummer, AuspraegungID, Matchcode, Charge, Menge,
            WEArtikelnummer, WEAuspraegungID, WEMatchcode, WECharge, WEMenge, Bemerkungen, Datum, FABelID, Arbeitsplatznummer, Source, Herkunft,
            RueckmeldungID, WERueckmeldungID, abaFreigabeStatus, WEabaFreigabeStatus, Verfallsdatum, WEVerfallsdatum)
        SELECT TOP (CASE WHEN @MaxAnzahlRueckmeldungen > 0 THEN @MaxAnzahlRueckmeldungen ELSE 2147483647 END)
            @Mandant, @ConnID, @JobID, @Modus, nullif(@ParentID, 0), @StrukturID, @NextEbene, @RootCharge, count(*), f.Artikelnummer, isnull(f.AuspraegungID, 0), min(a.Matchcode), fc.Charge, sum(fc.Menge),
            @Artikelnummer, @AuspraegungID, min(wa.Matchcode), @Charge, sum(mc.Menge), min(f.Meldung), min(f.DatumZeitStart), min(f.BelID), min(f.Arbeitsplatznummer),
            'ELBELORPpsRueckmeldungen', 'Material', CASE WHEN @Kumuliert = 1 THEN NULL ELSE min(f.RueckmeldungID) END, CASE WHEN @Kumuliert = 1 THEN NULL ELSE min(m.RueckmeldungID) END,
            min(c.abaFreigabeStatus), min(wc.abaFreigabeStatus), min(c.Verfallsdatum), min(wc.Verfallsdatum)
        FROM ELBELORPpsRueckmeldungen m
        INNER JOIN ELBELORPpsRueckmeldungenChargen mc ON mc.Mandant = m.Mandant AND mc.RueckmeldungID = m.RueckmeldungID
        INNER JOIN ELBELORPpsRueckmeldungen f ON f.Mandant = m.Mandant AND f.BelID = m.BelID AND f.Typ = 6
        INNER JOIN ELBELORPpsRueckmeldungenChargen fc ON fc.Mandant = f.Mandant AND fc.RueckmeldungID = f.RueckmeldungID
        LEFT JOIN ELBELORChargen c ON c.Mandant = f.Mandant AND c.Artikel = f.Artikelnummer AND c.AuspraegungId = isnull(f.AuspraegungID, 0) AND c.Charge = fc.Charge
        LEFT JOIN ELBELORChargen wc ON wc.Mandant = m.Mandant AND wc.Artikel = m.Artikelnummer AND wc.AuspraegungId = isnull(m.AuspraegungID, 0) AND wc.Charge = mc.Charge
        LEFT JOIN ELBELORArtikel a ON a.Mandant = f.Mandant AND a.Artikelnummer = f.Artikelnummer
        LEFT JOIN ELBELORArtikel wa ON wa.Mandant = m.Mandant AND wa.Artikelnummer = m.Artikelnummer
        WHERE m.Mandant = @Mandant AND m.Typ = 2 AND m.Artikelnummer = @Artikelnummer AND isnull(m.AuspraegungID, 0) = @AuspraegungID AND mc.Charge = @Charge
          AND (@FMFreigabeStatus IS NULL OR isnull(c.abaFreigabeStatus, 0) = @FMFreigabeStatus)
        GROUP BY f.Artikelnummer, isnull(f.AuspraegungID, 0), fc.Charge, CASE WHEN @Kumuliert = 1 THEN 0 ELSE f.RueckmeldungID END
    UPDATE tAbaWareneinsatz SET StrukturID = ID WHERE ID > @LastID AND JobID = @JobID AND StrukturID = 0
    WHILE EXISTS (SELECT 1 FROM tAbaWareneinsatz WHERE ID > @LastID AND Mandant = @Mandant AND JobID = @JobID AND Ebene = @NextEbene AND isnull(ParentID, 0) = @ParentID)
    BEGIN
        SELECT TOP 1 @ID = ID, @Struktur = StrukturID, @FMArtikel = Artikelnummer, @FMAuspraegung = AuspraegungID, @FMCharge = Charge FROM tAbaWareneinsatz
            WHERE ID > @LastID AND Mandant = @Mandant AND JobID = @JobID AND Ebene = @NextEbene AND isnull(ParentID, 0) = @ParentID ORDER BY ID
        SET @LastID = @ID
        EXEC abaWareneinsatzFillChargenWareneinsatzOut @ConnID = @ConnID, @JobID = @JobID, @Modus = @Modus, @Mandant = @Mandant, @Artikelnummer = @FMArtikel,
            @AuspraegungID = @FMAuspraegung, @Charge = @FMCharge, @RootCharge = @RootCharge, @Ebene = @NextEbene, @MaxEbene = @MaxEbene, @ParentID = @ID,
            @StrukturID = @Struktur, @MitPps = @MitPps, @MaxAnzahlRueckmeldungen = @MaxAnzahlRueckmeldungen, @MitPaletten = @MitPaletten,
            @FMFreigabeStatus = @FMFreigabeStatus, @Kumuliert = @Kumuliert, @UseFreigabeStatusRueckmeldung = @UseFreigabeStatusRueckmeldung, @IsDebug = @IsDebug
    END
END
GO
-- Both directions in one: @Modus 0 fills where the batch came from (input release status @MAFreigabeStatus), 1 where it went to
-- (@FMFreigabeStatus); quantities are always filled, so @MitMengen is not read.
CREATE PROCEDURE abaWareneinsatzFillChargenWareneinsatzInOut @ConnID int, @JobID int, @Modus smallint, @Mandant smallint,
    @Artikelnummer varchar(255), @AuspraegungID int, @Charge varchar(255), @RootCharge varchar(255), @Ebene int, @MaxEbene int,
    @ParentID int, @StrukturID int, @MitPps smallint, @MaxAnzahlRueckmeldungen int, @Kumuliert smallint, @MitPaletten smallint, @MitMengen smallint = 1,
    @FMFreigabeStatus smallint = NULL, @MAFreigabeStatus smallint = NULL, @UseFreigabeStatusRueckmeldung smallint = 0, @IsDebug smallint = 0, @Returnvalue int = 0 OUTPUT
AS
BEGIN
    SET @Returnvalue = 0
    IF @Modus = 0
        EXEC abaWareneinsatzFillChargenWareneinsatzIn @ConnID = @ConnID, @JobID = @JobID, @Modus = @Modus, @Mandant = @Mandant, @Artikelnummer = @Artikelnummer,
            @AuspraegungID = @AuspraegungID, @Charge = @Charge, @RootCharge = @RootCharge, @Ebene = @Ebene, @MaxEbene = @MaxEbene, @ParentID = @ParentID,
            @StrukturID = @StrukturID, @MitPps = @MitPps, @MaxAnzahlRueckmeldungen = @MaxAnzahlRueckmeldungen, @MitPaletten = @MitPaletten,
            @WEFreigabeStatus = @MAFreigabeStatus, @Kumuliert = @Kumuliert, @UseFreigabeStatusRueckmeldung = @UseFreigabeStatusRueckmeldung, @IsDebug = @IsDebug
    ELSE
        EXEC abaWareneinsatzFillChargenWareneinsatzOut @ConnID = @ConnID, @JobID = @JobID, @Modus = @Modus, @Mandant = @Mandant, @Artikelnummer = @Artikelnummer,
            @AuspraegungID = @AuspraegungID, @Charge = @Charge, @RootCharge = @RootCharge, @Ebene = @Ebene, @MaxEbene = @MaxEbene, @ParentID = @ParentID,
            @StrukturID = @StrukturID, @MitPps = @MitPps, @MaxAnzahlRueckmeldungen = @MaxAnzahlRueckmeldungen, @MitPaletten = @MitPaletten,
            @FMFreigabeStatus = @FMFreigabeStatus, @Kumuliert = @Kumuliert, @UseFreigabeStatusRueckmeldung = @UseFreigabeStatusRueckmeldung, @IsDebug = @IsDebug
END
GO
-- A range of batches: the batches of ELBELORChargen that @FilterClause (a WHERE fragment on ELBELORChargen) selects stand as
-- rows of level 0 of the job while each is filled as by the InOut procedure from its own root; then they are removed.
CREATE PROCEDURE abaWareneinsatzFillChargenWareneinsatzInOutVonBis @ConnID int, @JobID int, @Modus smallint, @MaxEbene int,
    @MitPps smallint, @MaxAnzahlRueckmeldungen int, @Kumuliert smallint, @MitPaletten smallint, @MitMengen smallint = 1,
    @FMFreigabeStatus smallint = NULL, @MAFreigabeStatus smallint = NULL, @FilterClause nvarchar(max), @UseFreigabeStatusRueckmeldung smallint = 0,
    @IsDebug smallint = 0, @Returnvalue int = 0 OUTPUT
AS
BEGIN
    DECLARE @sql nvarchar(max)
    DECLARE @LastID int
    DECLARE @ID int
    DECLARE @Mandant smallint
    DECLARE @Artikel varchar(255)
    DECLARE @Auspraegung int
    DECLARE @Charge varchar(255)
    DECLARE @Root varchar(255)
    SET @Returnvalue = 0
    SELECT @LastID = isnull(max(ID), 0) FROM tAbaWareneinsatz
    SET @sql = N'INSERT INTO tAbaWareneinsatz (Mandant, ConnID, JobID, Modus, Ebene, Artikelnummer, AuspraegungID, Charge) SELECT ELBELORChargen.Mandant, @ConnID, @JobID, @Modus, 0, ELBELORChargen.Artikel, ELBELORChargen.AuspraegungId, ELBELORChargen.Charge FROM ELBELORChargen WHERE ' + @FilterClause
    EXEC sp_executesql @sql, N'@ConnID int, @JobID int, @Modus smallint', @ConnID = @ConnID, @JobID = @JobID, @Modus = @Modus
    WHILE EXISTS (SELECT 1 FROM tAbaWareneinsatz WHERE ID > @LastID AND JobID = @JobID AND Ebene = 0)
    BEGIN
        SELECT TOP 1 @ID = ID, @Mandant = Mandant, @Artikel = Artikelnummer, @Auspraegung = AuspraegungID, @Charge = Charge FROM tAbaWareneinsatz
            WHERE ID > @LastID AND JobID = @JobID AND Ebene = 0 ORDER BY ID
        SET @LastID = @ID
        SET @Root = @Artikel + '::' + CAST(@Auspraegung AS varchar(20)) + '::' + @Charge
        EXEC abaWareneinsatzFillChargenWareneinsatzInOut @ConnID = @ConnID, @JobID = @JobID, @Modus = @Modus, @Mandant = @Mandant, @Artikelnummer = @Artikel,
            @AuspraegungID = @Auspraegung, @Charge = @Charge, @RootCharge = @Root, @Ebene = 0, @MaxEbene = @MaxEbene, @ParentID = 0, @StrukturID = 0,
            @MitPps = @MitPps, @MaxAnzahlRueckmeldungen = @MaxAnzahlRueckmeldungen, @Kumuliert = @Kumuliert, @MitPaletten = @MitPaletten, @MitMengen = @MitMengen,
            @FMFreigabeStatus = @FMFreigabeStatus, @MAFreigabeStatus = @MAFreigabeStatus, @UseFreigabeStatusRueckmeldung = @UseFreigabeStatusRueckmeldung, @IsDebug = @IsDebug
    END
    DELETE FROM tAbaWareneinsatz WHERE JobID = @JobID AND Ebene = 0
END
GO
