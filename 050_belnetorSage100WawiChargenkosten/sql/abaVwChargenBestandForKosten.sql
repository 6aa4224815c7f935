-- The batches in stock, by their key "article::variant::batch" (ELBELORChargen.abaArtikelCharge): 050
-- RecalcOptions.ToFilterClauseAbf/-Pps and AuftragKostenData (the batch-cost recalculation "only batches in stock").
CREATE VIEW abaVwChargenBestandForKosten AS
SELECT b.Mandant, b.Artikelnummer + '::' + CAST(b.AuspraegungID AS varchar(10)) + '::' + bc.Charge AS ArtCharge
FROM ELBELORLagerplatzbestaende b
INNER JOIN ELBELORLagerplatzbestaendeChargen bc ON bc.Mandant = b.Mandant AND bc.BestandsID = b.BestandsID
GROUP BY b.Mandant, b.Artikelnummer, b.AuspraegungID, bc.Charge
HAVING SUM(bc.Menge) > 0
GO
