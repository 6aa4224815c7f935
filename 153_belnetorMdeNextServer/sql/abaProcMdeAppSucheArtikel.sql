-- Input resolver of the field "Artikel" (InputController: abaProcMdeAppSuche + field): an EAN or article number to the
-- article and variant.
CREATE PROCEDURE abaProcMdeAppSucheArtikel @inp varchar(255)
AS
SELECT a.Artikelnummer, v.AuspraegungID, a.Bezeichnung1 FROM ELBELORArtikel a
INNER JOIN ELBELORArtikelVarianten v ON v.Mandant = a.Mandant AND v.Artikelnummer = a.Artikelnummer
WHERE v.EANNummer = @inp OR a.Artikelnummer = @inp
GO
