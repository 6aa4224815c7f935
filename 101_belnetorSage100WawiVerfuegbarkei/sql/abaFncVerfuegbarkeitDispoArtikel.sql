-- Delivery date moved on by the company's grace days (property 250204102 AnzahlKarenztage, working days; @reverse <> 0
-- goes back): 101 SageDateTimeExtensions.AddKarenzDays (BedarfsDecker*, *VerfuegbarkeitManager*).
CREATE FUNCTION talraVanGetLieferterminMitKarenztage (@Mandant smallint, @Liefertermin datetime, @Artikelnummer varchar(255), @reverse smallint)
RETURNS datetime
AS
BEGIN
    DECLARE @tage int = ISNULL((SELECT TOP 1 CAST(Wert AS int) FROM KHKMandanten WHERE Mandant = @Mandant AND Eigenschaft = 250204102 AND Jahr = 0 AND PartnerId = '*'), 0)
    RETURN dbo.abaAddWorkingDays(@Mandant, @Liefertermin, CASE WHEN @reverse <> 0 THEN -@tage ELSE @tage END)
END
GO
-- The open load on stock of one article variant by date (101 ArtikelbestandData.GetDispoVerlauf): the disposition rows of
-- the open document positions (ELBELORDispoArtikel, Menge signed: receipts positive, issues negative); receipts count from
-- their delivery date plus the grace days, issues from their delivery date; no warehouse transport time on a position.
CREATE FUNCTION abaFncVerfuegbarkeitDispoArtikel (@Mandant smallint, @Artikelnummer varchar(255), @AuspraegungID int)
RETURNS TABLE
AS
RETURN
SELECT d.Mandant, d.Artikelnummer, d.AuspraegungID, d.Menge,
       CASE WHEN d.Menge > 0 THEN dbo.talraVanGetLieferterminMitKarenztage(d.Mandant, d.Liefertermin, d.Artikelnummer, 0) ELSE d.Liefertermin END AS LieferterminMitKarenztage,
       0 AS Transportzeit
FROM ELBELORDispoArtikel d
WHERE d.Mandant = @Mandant AND d.Artikelnummer = @Artikelnummer AND d.AuspraegungID = @AuspraegungID
GO
