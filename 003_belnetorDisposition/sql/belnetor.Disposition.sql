-- Tables, view and procedures of the disposition engine (belnetor.Disposition): the columns the code reads and writes.
GO
CREATE TABLE abaDisArtikel (
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Matchcode varchar(255) NULL,
    Bezeichnung1 varchar(255) NULL,
    Bezeichnung2 varchar(255) NULL,
    AuspraegungText varchar(255) NULL,
    Hauptartikelgruppe varchar(255) NULL,
    Vaterartikelgruppe varchar(255) NULL,
    Artikelgruppe varchar(255) NULL,
    Basismengeneinheit varchar(255) NULL,
    DezimalstellenBasis smallint NULL,
    Lagermengeneinheit varchar(255) NULL,
    DezimalstellenLager smallint NULL,
    UmrechnungsFaktorLME decimal(19,6) NULL,
    Verkaufsmengeneinheit varchar(255) NULL,
    DezimalstellenVK smallint NULL,
    UmrechnungsfaktorVK decimal(19,6) NULL,
    VerpackungseinheitVK varchar(255) NULL,
    UmrechnungsfaktorVPVK decimal(19,6) NULL,
    Lagerfuehrung smallint NULL,
    Stuecklistentyp smallint NULL,
    Chargenpflicht smallint NULL,
    IstBestellartikel smallint NULL,
    IstVerkaufsartikel smallint NULL,
    IstFertigungsartikel smallint NULL,
    IstUnterbaugruppe smallint NULL,
    MinimaleLosgroesse decimal(19,6) NULL,
    MaximaleLosgroesse decimal(19,6) NULL,
    Schwundart varchar(255) NULL,
    Schwund decimal(19,6) NULL,
    Dispomodus smallint NULL,
    Disponent varchar(255) NULL,
    Sicherheitsbestandberechnen smallint NULL,
    Wiederbeschaffungszeit smallint NULL,
    WiederbeschaffungszeitKorrektur smallint NULL,
    Planungszyklus int NULL,
    Qualitaetssicherungszeit int NULL,
    Beschaffungszyklus int NULL,
    BZRahmen int NULL,
    PpsTerminierungPufferzeitVor smallint NULL,
    PpsTerminierungPufferzeitNach smallint NULL,
    PpsWiederbeschaffungszeit smallint NULL,
    PpsWiederbeschaffungszeitProMenge decimal(19,6) NULL,
    WiederbeschaffungszeitKomplett smallint NULL,
    Dispofaktor decimal(19,6) NULL,
    GewichtLME decimal(19,6) NULL,
    Volumen decimal(19,6) NULL,
    Memo varchar(max) NULL,
    Aktiv smallint NULL,
    PlanAusVKberechnen smallint NULL,
    ArtikelTyp varchar(255) NULL,
    RestlaufzeitGewoehlich int NULL,
    WiederbeschaffungszeitGewoehnlich smallint NULL,
    WiederbeschaffungszeitIntern smallint NULL,
    Produktgruppe varchar(255) NULL,
    IstFavorit smallint NULL,
    Produktionsgebinde decimal(19,6) NULL,
    Maximalbestand decimal(19,6) NULL,
    RahmenvertragBeginnFixtermin datetime NULL,
    BedarfSicherheitsmengeAuffuellen smallint NULL
,
    BeschaffungsRhythmusBeginnNext datetime NULL,
    BeschaffungsRhythmusEndeNext datetime NULL,
    BeschaffungsRhythmusBeginnOvernext datetime NULL,
    BeschaffungsRhythmusEndeOvernext datetime NULL
)
GO
CREATE TABLE abaDisArtikelStatistik (
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Standort varchar(255) NULL,
    StatistikArtikelnummer varchar(255) NULL,
    StatistikAuspraegungId int NULL,
    StatistikFaktor decimal(19,6) NULL,
    ReichweiteDatum datetime NULL,
    Reichweite int NULL,
    ReichweiteDatumBisSicherheitsMenge datetime NULL,
    ReichweiteBisSicherheitsMenge int NULL,
    ReichweiteRavMengeOffenDatum datetime NULL,
    RahmenvertragBeginn datetime NULL,
    RahmenvertragEnde datetime NULL,
    UnterdeckungRWDatum decimal(19,6) NULL,
    PlanOffenVergangenheit decimal(19,6) NULL,
    Standardabweichung decimal(19,6) NULL,
    VKproTagAvg decimal(19,6) NULL,
    VKproWocheAvg decimal(19,6) NULL,
    VKproTagAvgVorJahr decimal(19,6) NULL,
    Trend decimal(19,6) NULL,
    VKProTagAvgNormiert decimal(19,6) NULL,
    VKProTagAvgNormiertGewichtet decimal(19,6) NULL,
    VerbrauchProTagAvg decimal(19,6) NULL,
    VerbrauchProWocheAvg decimal(19,6) NULL,
    Sicherheitsbestand decimal(19,6) NULL,
    SicherheitsbestandFaktorBenutzer decimal(19,6) NULL,
    SicherheitsbestandFaktorAuto decimal(19,6) NULL,
    SicherheitsMenge decimal(19,6) NULL,
    Mindestbestand decimal(19,6) NULL,
    JahresSummeVK decimal(19,6) NULL,
    JahresSummeLager decimal(19,6) NULL,
    ABCKlasseEK varchar(255) NULL,
    ABCKlasseVK varchar(255) NULL,
    ABCKlasseVKRessource varchar(255) NULL,
    XYZKlasse varchar(255) NULL,
    Wachstumsfaktor decimal(19,6) NULL,
    LieferwochenTag varchar(255) NULL,
    PpsPrioritaet int NULL,
    Prioritaet int NULL,
    WiederVerfuegbarDatum datetime NULL,
    Bestellmenge decimal(19,6) NULL,
    Bestellzeitpunkt int NULL,
    Bestand decimal(19,6) NULL,
    PrognoseBisDatum decimal(19,6) NULL,
    ZugangBisDatum decimal(19,6) NULL,
    AbgangBisDatum decimal(19,6) NULL,
    ZugangGesamt decimal(19,6) NULL,
    AbgangGesamt decimal(19,6) NULL,
    BedarfBisDatum decimal(19,6) NULL,
    AnzahlPreise int NULL,
    AnzahlLieferanten int NULL,
    Hauptlieferant varchar(255) NULL,
    EAN varchar(255) NULL,
    MEKBasisME decimal(19,6) NULL,
    KEKBasisME decimal(19,6) NULL,
    LEKBasisME decimal(19,6) NULL,
    RavMengeOffen decimal(19,6) NULL,
    RavMengeOffenVorWiederVerfuegbar decimal(19,6) NULL,
    RavMengeOffenGesamt decimal(19,6) NULL,
    Abverkaufsanteil decimal(19,6) NULL,
    BisDatum datetime NULL,
    SaisonfaktorKW01 decimal(19,6) NULL,
    SaisonfaktorKW02 decimal(19,6) NULL,
    SaisonfaktorKW03 decimal(19,6) NULL,
    SaisonfaktorKW04 decimal(19,6) NULL,
    SaisonfaktorKW05 decimal(19,6) NULL,
    SaisonfaktorKW06 decimal(19,6) NULL,
    SaisonfaktorKW07 decimal(19,6) NULL,
    SaisonfaktorKW08 decimal(19,6) NULL,
    SaisonfaktorKW09 decimal(19,6) NULL,
    SaisonfaktorKW10 decimal(19,6) NULL,
    SaisonfaktorKW11 decimal(19,6) NULL,
    SaisonfaktorKW12 decimal(19,6) NULL,
    SaisonfaktorKW13 decimal(19,6) NULL,
    SaisonfaktorKW14 decimal(19,6) NULL,
    SaisonfaktorKW15 decimal(19,6) NULL,
    SaisonfaktorKW16 decimal(19,6) NULL,
    SaisonfaktorKW17 decimal(19,6) NULL,
    SaisonfaktorKW18 decimal(19,6) NULL,
    SaisonfaktorKW19 decimal(19,6) NULL,
    SaisonfaktorKW20 decimal(19,6) NULL,
    SaisonfaktorKW21 decimal(19,6) NULL,
    SaisonfaktorKW22 decimal(19,6) NULL,
    SaisonfaktorKW23 decimal(19,6) NULL,
    SaisonfaktorKW24 decimal(19,6) NULL,
    SaisonfaktorKW25 decimal(19,6) NULL,
    SaisonfaktorKW26 decimal(19,6) NULL,
    SaisonfaktorKW27 decimal(19,6) NULL,
    SaisonfaktorKW28 decimal(19,6) NULL,
    SaisonfaktorKW29 decimal(19,6) NULL,
    SaisonfaktorKW30 decimal(19,6) NULL,
    SaisonfaktorKW31 decimal(19,6) NULL,
    SaisonfaktorKW32 decimal(19,6) NULL,
    SaisonfaktorKW33 decimal(19,6) NULL,
    SaisonfaktorKW34 decimal(19,6) NULL,
    SaisonfaktorKW35 decimal(19,6) NULL,
    SaisonfaktorKW36 decimal(19,6) NULL,
    SaisonfaktorKW37 decimal(19,6) NULL,
    SaisonfaktorKW38 decimal(19,6) NULL,
    SaisonfaktorKW39 decimal(19,6) NULL,
    SaisonfaktorKW40 decimal(19,6) NULL,
    SaisonfaktorKW41 decimal(19,6) NULL,
    SaisonfaktorKW42 decimal(19,6) NULL,
    SaisonfaktorKW43 decimal(19,6) NULL,
    SaisonfaktorKW44 decimal(19,6) NULL,
    SaisonfaktorKW45 decimal(19,6) NULL,
    SaisonfaktorKW46 decimal(19,6) NULL,
    SaisonfaktorKW47 decimal(19,6) NULL,
    SaisonfaktorKW48 decimal(19,6) NULL,
    SaisonfaktorKW49 decimal(19,6) NULL,
    SaisonfaktorKW50 decimal(19,6) NULL,
    SaisonfaktorKW51 decimal(19,6) NULL,
    SaisonfaktorKW52 decimal(19,6) NULL,
    RahmenvertragBeginnFixtermin datetime NULL,
    ReichweiteRavMengeOffen int NULL,
    RahmenvertragErsterPlantermin datetime NULL
)
GO
CREATE TABLE abaDisAutoDispoHierarchie (
    InternalId uniqueidentifier NULL,
    InternalParentId uniqueidentifier NULL,
    HauptId uniqueidentifier NULL,
    Mandant smallint NULL,
    Standort varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Variante varchar(255) NULL,
    Matchcode varchar(255) NULL,
    Sollmenge decimal(19,6) NULL,
    SchwundSatz decimal(19,6) NULL,
    MengeGedeckt decimal(19,6) NULL,
    MengeFromBestand decimal(19,6) NULL,
    Menge decimal(19,6) NULL,
    SicherheitsMengeBedarf decimal(19,6) NULL,
    NichtVerfuegbar decimal(19,6) NULL,
    UmrechnungsFaktor decimal(19,6) NULL,
    Sollstarttermin datetime NULL,
    Sollendetermin datetime NULL,
    Beschaffungszyklus smallint NULL,
    Planungszyklus smallint NULL,
    FaEbene int NULL,
    Wiederbeschaffungszeit smallint NULL,
    Prioritaet int NULL,
    WiederVerfuegbarDatum datetime NULL,
    Meldung varchar(255) NULL,
    PpsRessourceErsetztDatum datetime NULL,
    Lagerfuehrung smallint NULL,
    HerkunftTyp smallint NULL

)
GO
CREATE TABLE abaDisBedarf (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NULL,
    Standort varchar(255) NULL,
    Termin datetime NULL,
    MengeBasis decimal(19,6) NULL,
    MengeBasisNichtVerfuegbar decimal(19,6) NULL
)
GO
CREATE TABLE abaDisLagerbestandZukunft (
    Mandant smallint NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Standort varchar(255) NULL,
    Datum datetime NULL,
    MengeBasis decimal(19,6) NULL,
    MengeBasisAutoDispo decimal(19,6) NULL,
    MengeBasisAufgeloest decimal(19,6) NULL,
    MengeBasisRahmen decimal(19,6) NULL,
    MengeBasisOhneZugang decimal(19,6) NULL

)
GO
CREATE TABLE abaDisPlan (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungId int NOT NULL,
    Standort varchar(255) NOT NULL,
    Termin datetime NULL,
    MengeBasis decimal(19,6) NULL,
    MengeBasisAutoDispo decimal(19,6) NULL,
    MengeBasisAufgeloest decimal(19,6) NULL
)
GO
CREATE TABLE abaDisLagerbestand (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Standort varchar(255) NOT NULL,
    BestandBasis decimal(19,6) NULL,
    MengeGesperrtBasis decimal(19,6) NULL
)
GO
CREATE TABLE abaDisLagerbestandChargen (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Standort varchar(255) NOT NULL,
    Charge varchar(255) NOT NULL,
    Verfallsdatum datetime NULL,
    BestandBasis decimal(19,6) NULL,
    MengeGesperrtBasis decimal(19,6) NULL
)
GO
CREATE TABLE abaDisMHDVerfall (
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Standort varchar(255) NULL,
    Charge varchar(255) NULL,
    Mhd datetime NULL,
    BestandVerfall decimal(19,6) NULL
)
GO
CREATE TABLE abaDisBeschaffungRhythmus (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    DatumVon datetime NOT NULL,
    DatumBis datetime NOT NULL,
    ProduktGruppe varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL
)
GO
CREATE TABLE abaDisAusfuerungsZeiten (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NULL,
    Bezeichnung varchar(255) NULL,
    StartZeit datetime NULL,
    EndeZeit datetime NULL,
    DauerSec decimal(19,3) NULL,
    DauerMin decimal(19,3) NULL,
    Memo varchar(max) NULL
)
GO
-- The dated movements of the articles (receipts positive, issues negative; Type 70 = material issue of a production order)
CREATE VIEW abavwDisBewegungenGemeinsam AS
SELECT d.Mandant, d.Artikelnummer, d.AuspraegungID, 'ohne' AS Standort, d.Liefertermin AS Bewegungsdatum, d.Menge AS MengeBasis, d.Type
FROM ELBELORDispoArtikel d
GO
CREATE PROCEDURE abaProcDisAusfuerungsZeitenBeginn @Mandant smallint, @Bezeichnung varchar(255), @StartZeit datetime
AS
BEGIN
    INSERT INTO abaDisAusfuerungsZeiten (Mandant, Bezeichnung, StartZeit) VALUES (@Mandant, @Bezeichnung, @StartZeit)
END
GO
CREATE PROCEDURE abaProcDisAusfuerungsZeitenEnde @Mandant smallint, @Bezeichnung varchar(255), @StartZeit datetime, @EndeZeit datetime
AS
BEGIN
    UPDATE abaDisAusfuerungsZeiten SET EndeZeit = @EndeZeit, DauerSec = DATEDIFF(second, @StartZeit, @EndeZeit),
           DauerMin = DATEDIFF(second, @StartZeit, @EndeZeit) / 60.0
     WHERE Mandant = @Mandant AND Bezeichnung = @Bezeichnung AND StartZeit = @StartZeit
END
GO
CREATE PROCEDURE abaProcDisAusfuerungsZeitenMemo @Mandant smallint, @Bezeichnung varchar(255), @StartZeit datetime, @Memo varchar(max)
AS
BEGIN
    UPDATE abaDisAusfuerungsZeiten SET Memo = ISNULL(Memo + CHAR(13) + CHAR(10), '') + @Memo
     WHERE Mandant = @Mandant AND Bezeichnung = @Bezeichnung AND StartZeit = @StartZeit
END
GO
-- The usual remaining shelf life of an article: the average days from a batch's creation to its expiry
CREATE PROCEDURE abaProcDisArtikelCalculateRestlaufzeitGewoehlich @Mandant smallint
AS
BEGIN
    UPDATE abaDisArtikel SET RestlaufzeitGewoehlich = ISNULL((SELECT AVG(DATEDIFF(day, c.USER_ErstelltDatum, c.Verfallsdatum)) FROM ELBELORChargen c
                                                               WHERE c.Mandant = abaDisArtikel.Mandant AND c.Artikel = abaDisArtikel.Artikelnummer
                                                                 AND c.AuspraegungId = abaDisArtikel.AuspraegungID
                                                                 AND c.Verfallsdatum IS NOT NULL AND c.USER_ErstelltDatum IS NOT NULL), 0)
     WHERE Mandant = @Mandant
END
GO
-- The article template of a run: the ERP article and variant data, the disposition settings kept from the last run
CREATE PROCEDURE abaProcDisArtikelGetTemplate @Mandant smallint
AS
BEGIN
    SELECT a.Mandant, a.Artikelnummer, v.AuspraegungID, a.Matchcode, a.Bezeichnung1, a.Bezeichnung2, a.Hauptartikelgruppe, a.Vaterartikelgruppe,
           a.Artikelgruppe, a.Basismengeneinheit, ISNULL(a.DezimalstellenBasis, 0) AS DezimalstellenBasis, a.Lagermengeneinheit,
           ISNULL(a.DezimalstellenLager, 0) AS DezimalstellenLager, ISNULL(a.UmrechnungsFaktorLME, 1) AS UmrechnungsFaktorLME,
           a.Verkaufsmengeneinheit, ISNULL(a.DezimalstellenVK, 0) AS DezimalstellenVK, ISNULL(a.UmrechnungsfaktorVK, 1) AS UmrechnungsfaktorVK,
           a.VerpackungseinheitVK, ISNULL(a.UmrechnungsfaktorVPVK, 1) AS UmrechnungsfaktorVPVK, ISNULL(a.Lagerfuehrung, 0) AS Lagerfuehrung,
           a.Stuecklistentyp, a.Chargenpflicht, ISNULL(a.IstBestellartikel, 0) AS IstBestellartikel, ISNULL(a.IstVerkaufsartikel, 0) AS IstVerkaufsartikel,
           ISNULL(a.IstFertigungsartikel, 0) AS IstFertigungsartikel, ISNULL(a.IstUnterbaugruppe, 0) AS IstUnterbaugruppe,
           ISNULL(a.MinimaleLosgroesse, 0) AS MinimaleLosgroesse, ISNULL(a.MaximaleLosgroesse, 0) AS MaximaleLosgroesse, a.Schwundart,
           ISNULL(a.Schwund, 0) AS Schwund, ISNULL(v.Wiederbeschaffungszeit, 0) AS Wiederbeschaffungszeit, ISNULL(v.Dispofaktor, 0) AS Dispofaktor,
           ISNULL(v.GewichtLME, 0) AS GewichtLME, a.Memo, ISNULL(a.Aktiv, 0) AS Aktiv, ISNULL(a.IstFavorit, 0) AS IstFavorit,
           d.Dispomodus, d.Disponent, ISNULL(d.Sicherheitsbestandberechnen, 0) AS Sicherheitsbestandberechnen, d.WiederbeschaffungszeitKorrektur,
           ISNULL(d.Planungszyklus, 0) AS Planungszyklus, ISNULL(d.Qualitaetssicherungszeit, 0) AS Qualitaetssicherungszeit,
           ISNULL(d.Beschaffungszyklus, 0) AS Beschaffungszyklus, ISNULL(d.BZRahmen, 0) AS BZRahmen,
           ISNULL(d.PpsTerminierungPufferzeitVor, 0) AS PpsTerminierungPufferzeitVor, ISNULL(d.PpsTerminierungPufferzeitNach, 0) AS PpsTerminierungPufferzeitNach,
           ISNULL(d.PpsWiederbeschaffungszeit, 0) AS PpsWiederbeschaffungszeit, ISNULL(d.PpsWiederbeschaffungszeitProMenge, 0) AS PpsWiederbeschaffungszeitProMenge,
           ISNULL(d.Volumen, 0) AS Volumen, ISNULL(d.PlanAusVKberechnen, 0) AS PlanAusVKberechnen, ISNULL(d.RestlaufzeitGewoehlich, 0) AS RestlaufzeitGewoehlich,
           ISNULL(d.WiederbeschaffungszeitGewoehnlich, 0) AS WiederbeschaffungszeitGewoehnlich, d.Produktgruppe,
           ISNULL(d.Produktionsgebinde, 0) AS Produktionsgebinde, ISNULL(d.Maximalbestand, 0) AS Maximalbestand, d.RahmenvertragBeginnFixtermin,
           ISNULL(d.BedarfSicherheitsmengeAuffuellen, 0) AS BedarfSicherheitsmengeAuffuellen
      FROM ELBELORArtikel a
     INNER JOIN ELBELORArtikelVarianten v ON v.Mandant = a.Mandant AND v.Artikelnummer = a.Artikelnummer
      LEFT JOIN abaDisArtikel d ON d.Mandant = a.Mandant AND d.Artikelnummer = a.Artikelnummer AND d.AuspraegungID = v.AuspraegungID
     WHERE a.Mandant = @Mandant
     ORDER BY a.Artikelnummer, v.AuspraegungID
END
GO
-- The calendar of the planning: Monat = year * 1000 + month, Week = year * 100 + ISO week, Tagesnummer = day of the week
CREATE TABLE abaDisDatum (
    Datum datetime NOT NULL PRIMARY KEY,
    Monat int NOT NULL,
    Week int NOT NULL,
    Tagesnummer int NOT NULL
)
GO
-- The resource lists (bills of material resolved per level) of the planned articles
CREATE TABLE abaDisRessListe (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungIDKopf int NOT NULL,
    Matchcode varchar(255) NULL,
    Ressourcenummer varchar(255) NOT NULL,
    RessAuspraegungID int NOT NULL,
    RessMatchcode varchar(255) NULL,
    Menge decimal(19,6) NULL,
    UmrechnungsFaktor decimal(19,6) NULL,
    Lagermengeneinheit varchar(255) NULL,
    ResslistenEbene int NULL
)
GO
-- The order templates of a run (AutoDispoData.GetAuftraegeTemplates), one procedure per origin (HerkunftTyp 1 purchase,
-- 2 production, 3 sales bill of material): one head per article and location, for production articles with the
-- components of their bill of material as sub-items (heads first). Sollendetermin is the earliest end (today plus the
-- complete replenishment time), UnterdeckungRWDatum the stock left at that date (stock + receipts - plan). The rows are
-- put together in the work table tabaDisAutoDispoTemplate, which gives them their types.
CREATE TABLE tabaDisAutoDispoTemplate (
    Mandant smallint NOT NULL,
    HerkunftTyp smallint NOT NULL,
    Nr int NOT NULL,
    Pos int NOT NULL,
    HauptId uniqueidentifier NOT NULL,
    InternalId uniqueidentifier NOT NULL,
    InternalParentId uniqueidentifier NULL,
    Standort varchar(255) NULL,
    Artikelnummer varchar(255) NULL,
    AuspraegungID int NULL,
    Matchcode varchar(255) NULL,
    Sollmenge decimal(19,6) NULL,
    SchwundSatz decimal(19,6) NULL,
    Menge decimal(19,6) NULL,
    UmrechnungsFaktor decimal(19,6) NULL,
    Sollendetermin datetime NULL,
    DisponierenHorizont datetime NULL,
    Wiederbeschaffungszeit smallint NULL,
    Beschaffungszyklus smallint NULL,
    Planungszyklus smallint NULL,
    Prioritaet int NULL,
    FaEbene int NULL,
    Lagerfuehrung smallint NULL,
    Produktgruppe varchar(255) NULL,
    WiederVerfuegbarDatum datetime NULL,
    UnterdeckungRWDatum decimal(19,6) NULL
)
GO
CREATE VIEW abavwDisAutoDispoKopf AS
SELECT a.Mandant, s.Standort, a.Artikelnummer, a.AuspraegungID, a.Matchcode, a.Schwund AS SchwundSatz, a.UmrechnungsFaktorLME AS UmrechnungsFaktor,
       ISNULL(a.WiederbeschaffungszeitKomplett, 0) AS WiederbeschaffungszeitKomplett, a.WiederbeschaffungszeitIntern AS Wiederbeschaffungszeit,
       a.Beschaffungszyklus, a.Planungszyklus, s.Prioritaet, a.Lagerfuehrung, a.Produktgruppe, s.WiederVerfuegbarDatum,
       a.IstFertigungsartikel, a.IstBestellartikel, a.Stuecklistentyp,
       ISNULL(lb.BestandBasis, 0) - ISNULL(lb.MengeGesperrtBasis, 0)
         + ISNULL((SELECT SUM(b.MengeBasis) FROM abavwDisBewegungenGemeinsam b WHERE b.Mandant = s.Mandant AND b.Artikelnummer = s.Artikelnummer
                     AND b.AuspraegungID = s.AuspraegungID AND b.Standort = s.Standort
                     AND b.Bewegungsdatum <= DATEADD(day, ISNULL(a.WiederbeschaffungszeitKomplett, 0), CAST(GETDATE() AS date))), 0)
         - ISNULL((SELECT SUM(p.MengeBasis) FROM abaDisPlan p WHERE p.Mandant = s.Mandant AND p.Artikelnummer = s.Artikelnummer
                     AND p.AuspraegungId = s.AuspraegungID AND p.Standort = s.Standort
                     AND p.Termin < DATEADD(day, ISNULL(a.WiederbeschaffungszeitKomplett, 0), CAST(GETDATE() AS date))), 0) AS BestandRW
FROM abaDisArtikel a
INNER JOIN abaDisArtikelStatistik s ON s.Mandant = a.Mandant AND s.Artikelnummer = a.Artikelnummer AND s.AuspraegungID = a.AuspraegungID
LEFT JOIN abaDisLagerbestand lb ON lb.Mandant = s.Mandant AND lb.Artikelnummer = s.Artikelnummer AND lb.AuspraegungID = s.AuspraegungID AND lb.Standort = s.Standort
GO
CREATE PROCEDURE abaProcDisAutoDispoAuftraegeTemplate @Mandant smallint, @VertriebRealTime datetime
AS
BEGIN
    DELETE FROM tabaDisAutoDispoTemplate WHERE Mandant = @Mandant AND HerkunftTyp = 1;
    INSERT INTO tabaDisAutoDispoTemplate (Mandant, HerkunftTyp, Nr, Pos, HauptId, InternalId, InternalParentId, Standort, Artikelnummer, AuspraegungID,
           Matchcode, Sollmenge, SchwundSatz, Menge, UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus,
           Planungszyklus, Prioritaet, FaEbene, Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum)
    SELECT k.Mandant, 1, k.Nr, 0, NEWID(), NEWID(), NULL, k.Standort, k.Artikelnummer, k.AuspraegungID, k.Matchcode, 0, k.SchwundSatz, 1,
           k.UmrechnungsFaktor, DATEADD(day, k.WiederbeschaffungszeitKomplett, @VertriebRealTime), DATEADD(day, k.WiederbeschaffungszeitKomplett, @VertriebRealTime),
           k.Wiederbeschaffungszeit, k.Beschaffungszyklus, k.Planungszyklus, k.Prioritaet, 0, k.Lagerfuehrung, k.Produktgruppe, k.WiederVerfuegbarDatum, k.BestandRW
      FROM (SELECT ROW_NUMBER() OVER (ORDER BY Artikelnummer, AuspraegungID, Standort) AS Nr, * FROM abavwDisAutoDispoKopf
             WHERE Mandant = @Mandant AND IstBestellartikel = -1 AND IstFertigungsartikel <> -1 AND ISNULL(Stuecklistentyp, 0) = 0) k;
    SELECT HauptId, InternalId, InternalParentId, Mandant, Standort, Artikelnummer, AuspraegungID, Matchcode, Sollmenge, SchwundSatz, Menge,
           UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus, Planungszyklus, Prioritaet, FaEbene,
           Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum, HerkunftTyp
      FROM tabaDisAutoDispoTemplate WHERE Mandant = @Mandant AND HerkunftTyp = 1
     ORDER BY Nr, Pos;
END
GO
CREATE PROCEDURE abaProcDisAutoDispoPpsTemplate @Mandant smallint, @VertriebRealTime datetime
AS
BEGIN
    DELETE FROM tabaDisAutoDispoTemplate WHERE Mandant = @Mandant AND HerkunftTyp = 2;
    INSERT INTO tabaDisAutoDispoTemplate (Mandant, HerkunftTyp, Nr, Pos, HauptId, InternalId, InternalParentId, Standort, Artikelnummer, AuspraegungID,
           Matchcode, Sollmenge, SchwundSatz, Menge, UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus,
           Planungszyklus, Prioritaet, FaEbene, Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum)
    SELECT k.Mandant, 2, k.Nr, 0, NEWID(), NEWID(), NULL, k.Standort, k.Artikelnummer, k.AuspraegungID, k.Matchcode, 0, k.SchwundSatz, 1,
           k.UmrechnungsFaktor, DATEADD(day, k.WiederbeschaffungszeitKomplett, @VertriebRealTime), DATEADD(day, k.WiederbeschaffungszeitKomplett, @VertriebRealTime),
           k.Wiederbeschaffungszeit, k.Beschaffungszyklus, k.Planungszyklus, k.Prioritaet, 0, k.Lagerfuehrung, k.Produktgruppe, k.WiederVerfuegbarDatum, k.BestandRW
      FROM (SELECT ROW_NUMBER() OVER (ORDER BY Artikelnummer, AuspraegungID, Standort) AS Nr, * FROM abavwDisAutoDispoKopf
             WHERE Mandant = @Mandant AND IstFertigungsartikel = -1) k;
    UPDATE tabaDisAutoDispoTemplate SET InternalId = HauptId WHERE Mandant = @Mandant AND HerkunftTyp = 2;
    INSERT INTO tabaDisAutoDispoTemplate (Mandant, HerkunftTyp, Nr, Pos, HauptId, InternalId, InternalParentId, Standort, Artikelnummer, AuspraegungID,
           Matchcode, Sollmenge, SchwundSatz, Menge, UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus,
           Planungszyklus, Prioritaet, FaEbene, Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum)
    SELECT h.Mandant, 2, h.Nr, ISNULL(st.Sortierung, 0) + 1, h.HauptId, NEWID(), h.InternalId, h.Standort, c.Artikelnummer, c.AuspraegungID, c.Matchcode,
           0, c.Schwund, st.Menge, c.UmrechnungsFaktorLME, h.Sollendetermin, h.DisponierenHorizont, c.WiederbeschaffungszeitIntern, c.Beschaffungszyklus,
           c.Planungszyklus, h.Prioritaet, 1, c.Lagerfuehrung, c.Produktgruppe, NULL, 0
      FROM tabaDisAutoDispoTemplate h
     INNER JOIN ELBELORArtikelStueckliste st ON st.Mandant = h.Mandant AND st.Stueckliste = h.Artikelnummer
     INNER JOIN abaDisArtikel c ON c.Mandant = st.Mandant AND c.Artikelnummer = st.Element AND c.AuspraegungID = ISNULL(st.AuspraegungID, 0)
     WHERE h.Mandant = @Mandant AND h.HerkunftTyp = 2 AND h.Pos = 0;
    SELECT HauptId, InternalId, InternalParentId, Mandant, Standort, Artikelnummer, AuspraegungID, Matchcode, Sollmenge, SchwundSatz, Menge,
           UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus, Planungszyklus, Prioritaet, FaEbene,
           Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum, HerkunftTyp
      FROM tabaDisAutoDispoTemplate WHERE Mandant = @Mandant AND HerkunftTyp = 2
     ORDER BY Nr, Pos;
END
GO
CREATE PROCEDURE abaProcDisAutoDispoStuecklistenTemplate @Mandant smallint, @VertriebRealTime datetime
AS
BEGIN
    DELETE FROM tabaDisAutoDispoTemplate WHERE Mandant = @Mandant AND HerkunftTyp = 3;
    INSERT INTO tabaDisAutoDispoTemplate (Mandant, HerkunftTyp, Nr, Pos, HauptId, InternalId, InternalParentId, Standort, Artikelnummer, AuspraegungID,
           Matchcode, Sollmenge, SchwundSatz, Menge, UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus,
           Planungszyklus, Prioritaet, FaEbene, Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum)
    SELECT k.Mandant, 3, k.Nr, 0, NEWID(), NEWID(), NULL, k.Standort, k.Artikelnummer, k.AuspraegungID, k.Matchcode, 0, k.SchwundSatz, 1,
           k.UmrechnungsFaktor, DATEADD(day, k.WiederbeschaffungszeitKomplett, @VertriebRealTime), DATEADD(day, k.WiederbeschaffungszeitKomplett, @VertriebRealTime),
           k.Wiederbeschaffungszeit, k.Beschaffungszyklus, k.Planungszyklus, k.Prioritaet, 0, k.Lagerfuehrung, k.Produktgruppe, k.WiederVerfuegbarDatum, k.BestandRW
      FROM (SELECT ROW_NUMBER() OVER (ORDER BY Artikelnummer, AuspraegungID, Standort) AS Nr, * FROM abavwDisAutoDispoKopf
             WHERE Mandant = @Mandant AND IstFertigungsartikel <> -1 AND ISNULL(Stuecklistentyp, 0) <> 0) k;
    UPDATE tabaDisAutoDispoTemplate SET InternalId = HauptId WHERE Mandant = @Mandant AND HerkunftTyp = 3;
    INSERT INTO tabaDisAutoDispoTemplate (Mandant, HerkunftTyp, Nr, Pos, HauptId, InternalId, InternalParentId, Standort, Artikelnummer, AuspraegungID,
           Matchcode, Sollmenge, SchwundSatz, Menge, UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus,
           Planungszyklus, Prioritaet, FaEbene, Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum)
    SELECT h.Mandant, 3, h.Nr, ISNULL(st.Sortierung, 0) + 1, h.HauptId, NEWID(), h.InternalId, h.Standort, c.Artikelnummer, c.AuspraegungID, c.Matchcode,
           0, c.Schwund, st.Menge, c.UmrechnungsFaktorLME, h.Sollendetermin, h.DisponierenHorizont, c.WiederbeschaffungszeitIntern, c.Beschaffungszyklus,
           c.Planungszyklus, h.Prioritaet, 1, c.Lagerfuehrung, c.Produktgruppe, NULL, 0
      FROM tabaDisAutoDispoTemplate h
     INNER JOIN ELBELORArtikelStueckliste st ON st.Mandant = h.Mandant AND st.Stueckliste = h.Artikelnummer
     INNER JOIN abaDisArtikel c ON c.Mandant = st.Mandant AND c.Artikelnummer = st.Element AND c.AuspraegungID = ISNULL(st.AuspraegungID, 0)
     WHERE h.Mandant = @Mandant AND h.HerkunftTyp = 3 AND h.Pos = 0;
    SELECT HauptId, InternalId, InternalParentId, Mandant, Standort, Artikelnummer, AuspraegungID, Matchcode, Sollmenge, SchwundSatz, Menge,
           UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus, Planungszyklus, Prioritaet, FaEbene,
           Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum, HerkunftTyp
      FROM tabaDisAutoDispoTemplate WHERE Mandant = @Mandant AND HerkunftTyp = 3
     ORDER BY Nr, Pos;
END
GO
-- The switch template of a production article (RessSwitchManager, AutoDispoData.GetSwitchAuftraegTemplate): the head as in
-- abaProcDisAutoDispoPpsTemplate (HerkunftTyp 4) with the materials of the article's other released resource list
-- (the first variant, Status 'G', other than @VarianteIst), the variant returned with every row; no rows without one.
CREATE PROCEDURE abaProcDisAutoDispoPpsSwitchAuftraegeTemplate @Mandant smallint, @Artikelnummer varchar(255), @AuspraegungId int, @VarianteIst varchar(255)
AS
BEGIN
    DELETE FROM tabaDisAutoDispoTemplate WHERE Mandant = @Mandant AND HerkunftTyp = 4;
    INSERT INTO tabaDisAutoDispoTemplate (Mandant, HerkunftTyp, Nr, Pos, HauptId, InternalId, InternalParentId, Standort, Artikelnummer, AuspraegungID,
           Matchcode, Sollmenge, SchwundSatz, Menge, UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus,
           Planungszyklus, Prioritaet, FaEbene, Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum)
    SELECT k.Mandant, 4, 1, 0, NEWID(), NEWID(), NULL, k.Standort, k.Artikelnummer, k.AuspraegungID, k.Matchcode, 0, k.SchwundSatz, 1,
           k.UmrechnungsFaktor, NULL, NULL, k.Wiederbeschaffungszeit, k.Beschaffungszyklus, k.Planungszyklus, k.Prioritaet, 0, k.Lagerfuehrung,
           k.Produktgruppe, k.WiederVerfuegbarDatum, k.BestandRW
      FROM abavwDisAutoDispoKopf k
     WHERE k.Mandant = @Mandant AND k.Artikelnummer = @Artikelnummer AND k.AuspraegungID = @AuspraegungId
       AND EXISTS (SELECT 1 FROM ELBELORPpsRessourcenKopf r WHERE r.Mandant = @Mandant AND r.Artikelnummer = @Artikelnummer
                      AND r.AuspraegungID = @AuspraegungId AND r.[Status] = 'G' AND r.Variante <> ISNULL(@VarianteIst, ''));
    UPDATE tabaDisAutoDispoTemplate SET InternalId = HauptId WHERE Mandant = @Mandant AND HerkunftTyp = 4;
    INSERT INTO tabaDisAutoDispoTemplate (Mandant, HerkunftTyp, Nr, Pos, HauptId, InternalId, InternalParentId, Standort, Artikelnummer, AuspraegungID,
           Matchcode, Sollmenge, SchwundSatz, Menge, UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus,
           Planungszyklus, Prioritaet, FaEbene, Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum)
    SELECT h.Mandant, 4, h.Nr, p.Position, h.HauptId, NEWID(), h.InternalId, h.Standort, c.Artikelnummer, c.AuspraegungID, c.Matchcode,
           0, c.Schwund, p.Menge, c.UmrechnungsFaktorLME, NULL, NULL, c.WiederbeschaffungszeitIntern, c.Beschaffungszyklus,
           c.Planungszyklus, h.Prioritaet, 1, c.Lagerfuehrung, c.Produktgruppe, NULL, 0
      FROM tabaDisAutoDispoTemplate h
     INNER JOIN ELBELORPpsRessourcenPositionen p ON p.Mandant = h.Mandant AND p.Artikelnummer = h.Artikelnummer AND p.AuspraegungIDKopf = h.AuspraegungID
     INNER JOIN abaDisArtikel c ON c.Mandant = p.Mandant AND c.Artikelnummer = p.RessourceNummer AND c.AuspraegungID = ISNULL(p.AuspraegungID, 0)
     WHERE h.Mandant = @Mandant AND h.HerkunftTyp = 4 AND h.Pos = 0
       AND p.Variante = (SELECT MIN(r.Variante) FROM ELBELORPpsRessourcenKopf r WHERE r.Mandant = @Mandant AND r.Artikelnummer = @Artikelnummer
                            AND r.AuspraegungID = @AuspraegungId AND r.[Status] = 'G' AND r.Variante <> ISNULL(@VarianteIst, ''));
    SELECT HauptId, InternalId, InternalParentId, Mandant, Standort, Artikelnummer, AuspraegungID, Matchcode, Sollmenge, SchwundSatz, Menge,
           UmrechnungsFaktor, Sollendetermin, DisponierenHorizont, Wiederbeschaffungszeit, Beschaffungszyklus, Planungszyklus, Prioritaet, FaEbene,
           Lagerfuehrung, Produktgruppe, WiederVerfuegbarDatum, UnterdeckungRWDatum, HerkunftTyp,
           (SELECT MIN(r.Variante) FROM ELBELORPpsRessourcenKopf r WHERE r.Mandant = @Mandant AND r.Artikelnummer = @Artikelnummer
               AND r.AuspraegungID = @AuspraegungId AND r.[Status] = 'G' AND r.Variante <> ISNULL(@VarianteIst, '')) AS Variante
      FROM tabaDisAutoDispoTemplate WHERE Mandant = @Mandant AND HerkunftTyp = 4
     ORDER BY Pos;
END
GO
