-- The disposition cockpit's procedures that 053's macros call (DispoArtikelStatBenutzerPriorität,
-- DispoArtikelStatBenutzerVariantenAuffuellen).
-- Priorities by turnover: over the months @Periode_Von .. @Periode_Bis (year * 1000 + month) each article of a location
-- is ranked by its issued quantity (the negative movements), 1 = most; the users' working rows take the new priority.
CREATE PROCEDURE abaProcDisArtikelStatistikPrioritaet @Mandant_ID smallint, @Periode_Von int, @Periode_Bis int
AS
BEGIN
    UPDATE abaDisArtikelStatistik SET Prioritaet = 1 + (SELECT COUNT(*) FROM abaDisArtikelStatistik o WHERE o.Mandant = abaDisArtikelStatistik.Mandant
               AND o.Standort = abaDisArtikelStatistik.Standort
               AND (SELECT ISNULL(-SUM(b.MengeBasis), 0) FROM abavwDisBewegungenGemeinsam b WHERE b.Mandant = o.Mandant AND b.Artikelnummer = o.Artikelnummer
                       AND b.AuspraegungID = o.AuspraegungID AND b.Standort = o.Standort AND b.MengeBasis < 0
                       AND YEAR(b.Bewegungsdatum) * 1000 + MONTH(b.Bewegungsdatum) BETWEEN @Periode_Von AND @Periode_Bis)
                 > (SELECT ISNULL(-SUM(b.MengeBasis), 0) FROM abavwDisBewegungenGemeinsam b WHERE b.Mandant = abaDisArtikelStatistik.Mandant
                       AND b.Artikelnummer = abaDisArtikelStatistik.Artikelnummer AND b.AuspraegungID = abaDisArtikelStatistik.AuspraegungID
                       AND b.Standort = abaDisArtikelStatistik.Standort AND b.MengeBasis < 0
                       AND YEAR(b.Bewegungsdatum) * 1000 + MONTH(b.Bewegungsdatum) BETWEEN @Periode_Von AND @Periode_Bis))
     WHERE Mandant = @Mandant_ID;
    UPDATE b SET Prioritaet = s.Prioritaet
      FROM abaDisArtikelStatistikBenutzer b
     INNER JOIN abaDisArtikelStatistik s ON s.Mandant = b.Mandant AND s.Artikelnummer = b.Artikelnummer AND s.AuspraegungID = b.AuspraegungID AND s.Standort = b.Standort
     WHERE b.Mandant = @Mandant_ID;
END
GO
-- The priorities are cleared (statistics and the users' working rows).
CREATE PROCEDURE abaProcDisArtikelStatistikPrioritaetLoeschen @Mandant_ID smallint
AS
BEGIN
    UPDATE abaDisArtikelStatistik SET Prioritaet = 0 WHERE Mandant = @Mandant_ID
    UPDATE abaDisArtikelStatistikBenutzer SET Prioritaet = 0 WHERE Mandant = @Mandant_ID
END
GO
-- Variants filled up: where the user orders one variant of an article at a location (Disponieren > 0), the article's
-- other variants with a proposal but nothing to order take their proposal as the quantity to order (in purchase units
-- too) and are marked changed; one article (@Artikelnummer) or all (NULL).
CREATE PROCEDURE abaProcDisGetVariantenAuffuellenBestellmengen @Mandant smallint, @Benutzer varchar(255), @Standort varchar(255), @Artikelnummer varchar(255)
AS
BEGIN
    UPDATE abaDisArtikelStatistikBenutzer SET Disponieren = Dispovorschlag, DisponierenEKME = Dispovorschlag / ISNULL(NULLIF(UmrechnungsfaktorEK, 0), 1), IstGeaendert = -1
     WHERE Mandant = @Mandant AND Benutzer = @Benutzer AND Standort = @Standort AND (@Artikelnummer IS NULL OR Artikelnummer = @Artikelnummer)
       AND ISNULL(Disponieren, 0) = 0 AND ISNULL(Dispovorschlag, 0) > 0
       AND EXISTS (SELECT 1 FROM abaDisArtikelStatistikBenutzer v WHERE v.Mandant = abaDisArtikelStatistikBenutzer.Mandant AND v.Benutzer = abaDisArtikelStatistikBenutzer.Benutzer
                      AND v.Standort = abaDisArtikelStatistikBenutzer.Standort AND v.Artikelnummer = abaDisArtikelStatistikBenutzer.Artikelnummer
                      AND v.AuspraegungID <> abaDisArtikelStatistikBenutzer.AuspraegungID AND v.Disponieren > 0)
END
GO
