-- Columns of the stock-place limits (abaLagerplatzBestandsgrenzen, created by 064) that 169 reads and writes.
ALTER TABLE abaLagerplatzBestandsgrenzen ADD Mindestbestand decimal(19,6) NULL
GO
ALTER TABLE abaLagerplatzBestandsgrenzen ADD MaximalMenge decimal(19,6) NULL
GO
ALTER TABLE abaLagerplatzBestandsgrenzen ADD Gebindefaktor decimal(19,6) NULL
GO
ALTER TABLE abaLagerplatzBestandsgrenzen ADD KommAusVorratAbMenge decimal(19,6) NULL
GO
-- Refill of picking places (SqlLagerplatzBestandsgrenzen, 015 MdeKommLagerFuellen): one row per stock-place limit with the
-- stock on its place (on its warehouse when it names no place) and the article's total stock; an active limit whose
-- stock is below the minimum is to be refilled up to the maximum, rounded down to whole packs (Gebindefaktor).
CREATE VIEW abavwMdeKommLagerFuellenBestand AS
SELECT n.*, CASE WHEN n.Gebindefaktor > 0 THEN CAST(n.Nachfuellmenge / n.Gebindefaktor AS int) * n.Gebindefaktor ELSE n.Nachfuellmenge END AS NachfuellMengeAbgerundet
FROM (SELECT b.*, CASE WHEN b.Aktiv = -1 AND b.LagerplatzBestand < b.Mindestbestand THEN -1 ELSE 0 END AS IstNachfuellen,
             CASE WHEN b.Aktiv = -1 AND b.LagerplatzBestand < b.Mindestbestand THEN b.MaximalMenge - b.LagerplatzBestand ELSE 0 END AS Nachfuellmenge
      FROM (SELECT lg.Mandant, lg.PlatzID, lg.Artikelnummer, lg.AuspraegungID,
                   ISNULL(lg.Lagerkennung, p.Lagerkennung) AS Lagerkennung,
                   ISNULL(lg.Standort, o.USER_Standort) AS LagerStandort,
                   ISNULL(lg.Kommissionierzone, ISNULL(p.USER_Kommissionierzone, o.USER_Kommissionierzone)) AS LagerKommissionierzone,
                   lg.Mindestbestand, lg.MaximalMenge, lg.Gebindefaktor, lg.KommAusVorratAbMenge, lg.Aktiv,
                   (SELECT ISNULL(SUM(s.Bestand), 0) FROM ELBELORLagerplatzbestaende s
                     WHERE s.Mandant = lg.Mandant AND s.Artikelnummer = lg.Artikelnummer AND s.AuspraegungID = lg.AuspraegungID
                       AND (s.PlatzID = lg.PlatzID OR ISNULL(lg.PlatzID, 0) = 0 AND s.PlatzID IN
                            (SELECT x.PlatzID FROM ELBELORLagerplaetze x WHERE x.Mandant = lg.Mandant AND x.Lagerkennung = lg.Lagerkennung))) AS LagerplatzBestand,
                   (SELECT ISNULL(SUM(s.Bestand), 0) FROM ELBELORLagerplatzbestaende s
                     WHERE s.Mandant = lg.Mandant AND s.Artikelnummer = lg.Artikelnummer AND s.AuspraegungID = lg.AuspraegungID) AS GesamtBestand
            FROM abaLagerplatzBestandsgrenzen lg
            LEFT JOIN ELBELORLagerplaetze p ON p.Mandant = lg.Mandant AND p.PlatzID = lg.PlatzID
            LEFT JOIN ELBELORLagerorte o ON o.Mandant = lg.Mandant AND o.Lagerkennung = ISNULL(p.Lagerkennung, lg.Lagerkennung)) b) n
GO
