-- The disposition cockpit's procedures that 052's code calls (BusinessProcess.DisArtikelStatistikBenutzer, DispoGraphData,
-- DispoPlanVerwendung), and the per-connection work tables the cockpit's graph and where-used views read.
-- The article graph of one article and location (DispoGraphData): the future stock per date, the plan due that day and
-- the safety quantity, per connection (ConnID).
CREATE TABLE abaDisArtikelGraph (
    ConnID int NOT NULL,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Standort varchar(255) NOT NULL,
    Datum datetime NULL,
    Bestand decimal(19,6) NULL,
    Plan decimal(19,6) NULL,
    SicherheitsMenge decimal(19,6) NULL
)
GO
-- Where an article is used (DispoPlanVerwendung): every head of the resource lists (all levels) that holds it, with the
-- head's planned quantities and the demand they make of the article, per connection (ConnID).
CREATE TABLE abaDisPlanVerwendung (
    ConnID int NOT NULL,
    Mandant smallint NOT NULL,
    Artikelnummer varchar(255) NOT NULL,
    AuspraegungID int NOT NULL,
    Standort varchar(255) NOT NULL,
    Ebene int NULL,
    VerwendetIn varchar(255) NULL,
    VerwendetInAuspraegungID int NULL,
    Matchcode varchar(255) NULL,
    Menge decimal(19,6) NULL,
    Termin datetime NULL,
    PlanMengeBasis decimal(19,6) NULL,
    BedarfMengeBasis decimal(19,6) NULL
)
GO
-- A user's cockpit session: the user's working rows of the connection are made anew from the article statistics and
-- the article's disposition settings (supplier: the article's main supplier), and a totals row per location.
CREATE PROCEDURE abaProcDisStartSession @Mandant smallint, @ConnId int, @Benutzer varchar(255)
AS
BEGIN
    DELETE FROM abaDisArtikelStatistikBenutzer WHERE Mandant = @Mandant AND ConnId = @ConnId AND Benutzer = @Benutzer
    INSERT INTO abaDisArtikelStatistikBenutzer (ConnId, Mandant, Artikelnummer, AuspraegungID, Standort, Benutzer, Sicherheitsbestandberechnen,
           PlanAusVKberechnen, Wiederbeschaffungszeit, Planungszyklus, Qualitaetssicherungszeit, Beschaffungszyklus, BZRahmen, PpsWiederbeschaffungszeit,
           Dispofaktor, Mindestbestand, SicherheitsbestandFaktorBenutzer, StatistikArtikelnummer, StatistikAuspraegungId, Prioritaet,
           WiederVerfuegbarDatum, BisDatum, RahmenvertragBeginn, RahmenvertragEnde, RahmenvertragErsterPlantermin, AnzahlPreise, Lieferant,
           Disponieren, DisponierenRahmen, IstGeaendert, Bearbeitet)
    SELECT @ConnId, s.Mandant, s.Artikelnummer, s.AuspraegungID, s.Standort, @Benutzer, a.Sicherheitsbestandberechnen,
           a.PlanAusVKberechnen, a.Wiederbeschaffungszeit, a.Planungszyklus, a.Qualitaetssicherungszeit, a.Beschaffungszyklus, a.BZRahmen, a.PpsWiederbeschaffungszeit,
           a.Dispofaktor, s.Mindestbestand, s.SicherheitsbestandFaktorBenutzer, s.StatistikArtikelnummer, s.StatistikAuspraegungId, s.Prioritaet,
           s.WiederVerfuegbarDatum, s.BisDatum, s.RahmenvertragBeginn, s.RahmenvertragEnde, s.RahmenvertragErsterPlantermin, s.AnzahlPreise, s.Hauptlieferant,
           0, 0, 0, 0
      FROM abaDisArtikelStatistik s
      LEFT JOIN abaDisArtikel a ON a.Mandant = s.Mandant AND a.Artikelnummer = s.Artikelnummer AND a.AuspraegungID = s.AuspraegungID
     WHERE s.Mandant = @Mandant
    DELETE FROM tabaDisArtikelStatistikBenutzer WHERE Mandant = @Mandant AND Benutzer = @Benutzer
    INSERT INTO tabaDisArtikelStatistikBenutzer (Mandant, Standort, Benutzer, Gesamtpreis, GesamtGewicht, GesamtVolumen, GesamtWertMEK, GesamtWertKEK, GesamtWertLEK, IstGeaendert)
    SELECT DISTINCT Mandant, Standort, @Benutzer, 0, 0, 0, 0, 0, 0, 0 FROM abaDisArtikelStatistik WHERE Mandant = @Mandant
END
GO
-- The user's changed working rows (IstGeaendert = -1) of the connection are written back to the master data: the
-- article's disposition settings and the statistics' minimum stock, safety factor, statistics article and priority.
CREATE PROCEDURE abaProcDisUpdateStammdaten @Mandant smallint, @ConnId int, @Benutzer varchar(255)
AS
BEGIN
    UPDATE a SET Sicherheitsbestandberechnen = b.Sicherheitsbestandberechnen, PlanAusVKberechnen = b.PlanAusVKberechnen,
           Wiederbeschaffungszeit = b.Wiederbeschaffungszeit, Planungszyklus = b.Planungszyklus, Qualitaetssicherungszeit = b.Qualitaetssicherungszeit,
           Beschaffungszyklus = b.Beschaffungszyklus, BZRahmen = b.BZRahmen, PpsWiederbeschaffungszeit = b.PpsWiederbeschaffungszeit, Dispofaktor = b.Dispofaktor
      FROM abaDisArtikel a
     INNER JOIN abaDisArtikelStatistikBenutzer b ON b.Mandant = a.Mandant AND b.Artikelnummer = a.Artikelnummer AND b.AuspraegungID = a.AuspraegungID
     WHERE b.Mandant = @Mandant AND b.ConnId = @ConnId AND b.Benutzer = @Benutzer AND b.IstGeaendert = -1;
    UPDATE s SET Mindestbestand = b.Mindestbestand, SicherheitsbestandFaktorBenutzer = b.SicherheitsbestandFaktorBenutzer,
           StatistikArtikelnummer = b.StatistikArtikelnummer, StatistikAuspraegungId = b.StatistikAuspraegungId, Prioritaet = b.Prioritaet
      FROM abaDisArtikelStatistik s
     INNER JOIN abaDisArtikelStatistikBenutzer b ON b.Mandant = s.Mandant AND b.Artikelnummer = s.Artikelnummer AND b.AuspraegungID = s.AuspraegungID AND b.Standort = s.Standort
     WHERE b.Mandant = @Mandant AND b.ConnId = @ConnId AND b.Benutzer = @Benutzer AND b.IstGeaendert = -1;
END
GO
-- The user's working row of the article, variant and location takes the supplier and its purchase data (order number,
-- minimum order quantity in base units, purchase unit and factor, replenishment time, prices per base and purchase unit).
CREATE PROCEDURE abaProcDisArtikelSetLieferant @Mandant smallint, @Artikelnummer varchar(255), @AuspraegungID int, @Standort varchar(255),
                                               @Lieferant varchar(255), @Benutzer varchar(255)
AS
BEGIN
    UPDATE b SET Lieferant = l.Lieferant, LieferantMatchcode = k.Matchcode, Bestellnummer = l.Bestellnummer,
           MindestestellmengeBasisME = ISNULL(l.Mindestbestellmenge, 0) * ISNULL(l.UmrechnungsfaktorEK, 1), Einkaufsmengeneinheit = l.Einkaufsmengeneinheit,
           UmrechnungsfaktorEK = ISNULL(l.UmrechnungsfaktorEK, 1), PreiseinheitEK = ISNULL(l.PreiseinheitEK, 1), Rabatt = ISNULL(l.Rabattsatz, 0),
           WiederbeschaffungszeitLieferant = l.Wiederbeschaffungszeit, EinzelpreisEKME = l.Einzelpreis,
           EinzelpreisBasisME = ISNULL(l.Einzelpreis, 0) / ISNULL(l.UmrechnungsfaktorEK, 1) / ISNULL(l.PreiseinheitEK, 1)
      FROM abaDisArtikelStatistikBenutzer b
     INNER JOIN ELBELORArtikelLieferant l ON l.Mandant = b.Mandant AND l.Artikelnummer = b.Artikelnummer AND l.AuspraegungID = b.AuspraegungID
      LEFT JOIN ELBELORKontokorrent k ON k.Mandant = l.Mandant AND k.Kto = l.Lieferant
     WHERE b.Mandant = @Mandant AND b.Artikelnummer = @Artikelnummer AND b.AuspraegungID = @AuspraegungID AND b.Standort = @Standort
       AND b.Benutzer = @Benutzer AND l.Lieferant = @Lieferant;
END
GO
-- As abaProcDisArtikelSetLieferant, and the supplier becomes the main supplier of the article variant and its statistics.
CREATE PROCEDURE abaProcDisArtikelSetLieferantHauptlieferant @Mandant smallint, @Artikelnummer varchar(255), @AuspraegungID int, @Standort varchar(255),
                                                             @Lieferant varchar(255), @Benutzer varchar(255)
AS
BEGIN
    EXEC abaProcDisArtikelSetLieferant @Mandant, @Artikelnummer, @AuspraegungID, @Standort, @Lieferant, @Benutzer
    UPDATE ELBELORArtikelVarianten SET Hauptlieferant = @Lieferant WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID
    UPDATE abaDisArtikelStatistik SET Hauptlieferant = @Lieferant
     WHERE Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Standort = @Standort
END
GO
-- The article graph of one article, variant and location for the connection: the future stock per date with the plan
-- due that day and the safety quantity.
CREATE PROCEDURE abaProcDisPrepareArtikelForUI @ConnId int, @Mandant smallint, @Standort varchar(255), @Artikelnummer varchar(255), @AuspraegungID int
AS
BEGIN
    DELETE FROM abaDisArtikelGraph WHERE ConnID = @ConnId AND Mandant = @Mandant
    INSERT INTO abaDisArtikelGraph (ConnID, Mandant, Artikelnummer, AuspraegungID, Standort, Datum, Bestand, Plan, SicherheitsMenge)
    SELECT @ConnId, z.Mandant, z.Artikelnummer, z.AuspraegungID, z.Standort, z.Datum, z.MengeBasis,
           ISNULL((SELECT SUM(p.MengeBasis) FROM abaDisPlan p WHERE p.Mandant = z.Mandant AND p.Artikelnummer = z.Artikelnummer
                      AND p.AuspraegungId = z.AuspraegungID AND p.Standort = z.Standort AND p.Termin = z.Datum), 0),
           ISNULL((SELECT s.SicherheitsMenge FROM abaDisArtikelStatistik s WHERE s.Mandant = z.Mandant AND s.Artikelnummer = z.Artikelnummer
                      AND s.AuspraegungID = z.AuspraegungID AND s.Standort = z.Standort), 0)
      FROM abaDisLagerbestandZukunft z
     WHERE z.Mandant = @Mandant AND z.Artikelnummer = @Artikelnummer AND z.AuspraegungID = @AuspraegungID AND z.Standort = @Standort
END
GO
-- Where the article is used, over all levels of the resource lists, for the connection: each head holding it, with the
-- head's planned quantities at the location and the demand (plan times the quantity per head) they make of the article.
CREATE PROCEDURE abaProcDisArtikelVerwendungAll @ConnId int, @Mandant smallint, @Artikelnummer varchar(255), @AuspraegungID int, @Standort varchar(255)
AS
BEGIN
    DELETE FROM abaDisPlanVerwendung WHERE ConnID = @ConnId AND Mandant = @Mandant
    INSERT INTO abaDisPlanVerwendung (ConnID, Mandant, Artikelnummer, AuspraegungID, Standort, Ebene, VerwendetIn, VerwendetInAuspraegungID, Matchcode,
                                      Menge, Termin, PlanMengeBasis, BedarfMengeBasis)
    SELECT @ConnId, r.Mandant, r.Ressourcenummer, r.RessAuspraegungID, @Standort, r.ResslistenEbene, r.Artikelnummer, r.AuspraegungIDKopf, r.Matchcode,
           r.Menge, p.Termin, p.MengeBasis, p.MengeBasis * r.Menge
      FROM abaDisRessListe r
      LEFT JOIN abaDisPlan p ON p.Mandant = r.Mandant AND p.Artikelnummer = r.Artikelnummer AND p.AuspraegungId = r.AuspraegungIDKopf AND p.Standort = @Standort
     WHERE r.Mandant = @Mandant AND r.Ressourcenummer = @Artikelnummer AND r.RessAuspraegungID = @AuspraegungID
END
GO
