-- 015 (VK release, MdeBelegConverterAbfBelege.CheckLagerbestandReservierungenVk, MdeBelegConverterBaseAbf
-- .GetMengenBelegfreigabeVk): per sales document, article and variant the base quantity still to release to MDE
-- documents (ordered less delivered of each open process position, less what MDE target and captured documents hold
-- of it and have not processed; not below 0), and whether the article may be released (-1) or not (0).
CREATE VIEW abaVwMdeFreigabeMengenVK
AS
SELECT v.Mandant, v.BelID, v.Artikelnummer, v.AuspraegungID,
       SUM(CASE WHEN v.Offen > 0 THEN v.Offen ELSE 0 END) AS MdeMengeNochFreizugeben,
       dbo.abaMdeGetIstFreigabeVkBelegPosZulaessig(v.Mandant, v.BelID, v.Artikelnummer, v.AuspraegungID) AS IstMdeFreigabeZulaessig
FROM (SELECT DISTINCT p.Mandant, p.BelID, p.VorPosID, p.Artikelnummer, ISNULL(p.AuspraegungID, 0) AS AuspraegungID,
             ISNULL(vp.GGBestellt, 0) - ISNULL(vp.GGGeliefert, 0)
             - dbo.abaMdeGetMdeBelegMengeBasisFreigegeben(p.Mandant, p.BelID, p.VorPosID, p.Artikelnummer, ISNULL(p.AuspraegungID, 0), 'VK', 0)
             - dbo.abaMdeGetMdeBelegMengeBasisErfasst(p.Mandant, p.BelID, p.VorPosID, p.Artikelnummer, ISNULL(p.AuspraegungID, 0), 'VK', 0) AS Offen
      FROM KHKVKBelegePositionen p
      INNER JOIN KHKVKVorgaengePositionen vp ON vp.Mandant = p.Mandant AND vp.VorPosID = p.VorPosID
      WHERE p.Positionstyp = 1 AND ISNULL(vp.GGErfuellt, 0) = 0) v
GROUP BY v.Mandant, v.BelID, v.Artikelnummer, v.AuspraegungID
GO
