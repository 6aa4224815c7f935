-- 089: texts of an article and its variants as the analysis heads read them (ErfassungsHelper via ArtikelVariantenTexteData):
-- one row per variant, one row with AuspraegungID 0 for an article without variants
CREATE VIEW abavwArtikelVariantenTexte AS
SELECT a.Mandant, a.Artikelnummer, COALESCE(v.AuspraegungID, 0) AS AuspraegungID,
       a.Bezeichnung1 AS ArtikelBezeichnung1, a.Bezeichnung2 AS ArtikelBezeichnung2, a.Chargenpflicht AS ArtikelChargenpflicht,
       a.Matchcode AS ArtikelMatchcode, a.Artikelgruppe, a.Variante AS ArtikelVariante,
       NULL AS ArtikelVariantenText, NULL AS ArtikelVariantenTextWithTitles,
       COALESCE(v.AuspraegungID, 0) AS abaArtikelAuspraegungID, COALESCE(v.AuspraegungID, 0) AS OlArtikelAuspraegungID
FROM ELBELORArtikel a
LEFT JOIN ELBELORArtikelVarianten v ON v.Mandant = a.Mandant AND v.Artikelnummer = a.Artikelnummer
GO
