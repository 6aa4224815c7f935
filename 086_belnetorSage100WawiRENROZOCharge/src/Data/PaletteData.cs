/*
 * Lists the shipping units in abaPaletten that hold a given batch of an article variant for one
 * client. It returns one row per position batch entry matching the batch, together with the
 * storage place name, release fields and a reason text. Each row also carries a comma-separated
 * list of all batches on the same position. Quantities come back as 0 for units not in stock, and
 * inactive or deleted units are not filtered out; their flags are returned as columns instead.
 */
using System.Collections.Generic;
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Data
{
    public static class PaletteData
    {
        public static IEnumerable<ChargeVersandeinheitenItem> GetChargeVersandeinheiten(Mandant man, string artikelnummer, int auspraegungId, string charge)
        {
            // Versandeinheit and GUID are converted to varchar(128), so they arrive as strings.
            // For FreigabeStatus 1, Grund joins the Bezeichnung of active blocking reasons
            // (IstGesperrt = -1) ordered by GesperrtDatum. For 4, it joins the active special
            // releases ordered by StatusDatum, and for any other status it is empty. FOR XML
            // PATH('') concatenates ",X,Y" and STUFF(..., 1, 1, '') cuts the leading comma, giving
            // "X,Y". Menge, MengeBasis, MengeHandelseinheiten and MengeCharge become 0 when
            // IstInBestand is 0 or NULL. Example: a unit with IstInBestand NULL and Menge 10
            // reports Menge 0. Chargen lists every batch of the position as "Charge (Menge)",
            // ordered by AnzeigeIndex, then Charge. It is not zeroed for units out of stock. The
            // LEFT JOIN keeps units without a matching storage place, with Lagerplatz NULL.
            var sql = @"SELECT abaPaletten.Mandant AS Mandant 
                , CONVERT(varchar(128), abaPaletten.Versandeinheit) AS Versandeinheit 
                , abaPaletten.Belegjahr AS Belegjahr 
                , abaPaletten.PalID AS PalID 
                , abaPaletten.VersandeinheitFormatiert AS VersandeinheitFormatiert 
                , abaPaletten.VaterVersandeinheitFormatiert AS VaterVersandeinheitFormatiert 
                , abaPaletten.Herstellungsdatum AS Herstellungsdatum 
                , abaPaletten.IstInBestand AS IstInBestand 
                , abaPaletten.LagerplatzID AS LagerplatzID 
                , ELBELORLagerplaetze.Kurzbezeichnung AS Lagerplatz 
                , abaPaletten.IstFreigegeben AS IstFreigegeben 
                , abaPaletten.Freigabedatum AS Freigabedatum 
                , abaPaletten.FreigabeStatus AS FreigabeStatus 
                , CASE abaPaletten.FreigabeStatus
                	WHEN 1 THEN
                		(SELECT STUFF(( 
                			SELECT ',' + ps.Bezeichnung 
                			FROM abaPalettenSperrgruende ps WITH(ReadUnCommitted) 
                			WHERE ps.IstGesperrt = -1 
                			AND ps.Mandant = abaPaletten.Mandant AND ps.Versandeinheit = abaPaletten.Versandeinheit AND ps.Belegjahr = abaPaletten.Belegjahr 
                			ORDER BY ps.GesperrtDatum 
                			FOR XML PATH('') 
                		), 1, 1, ''))
                	WHEN 4 THEN
                		(SELECT STUFF(( 
                			SELECT ',' + ps.Bezeichnung 
                			FROM abaPalettenSonderfreigaben ps WITH(ReadUnCommitted) 
                			WHERE ps.Aktiv <> 0 
                			AND ps.Mandant = abaPaletten.Mandant AND ps.Versandeinheit = abaPaletten.Versandeinheit AND ps.Belegjahr = abaPaletten.Belegjahr 
                			ORDER BY ps.StatusDatum 
                			FOR XML PATH('') 
                		), 1, 1, ''))
                	ELSE ''
                	END AS Grund 
                , abaPaletten.Aktiv AS Aktiv 
                , abaPaletten.IstGeloescht AS IstGeloescht 
                , CONVERT(varchar(128), abaPaletten.GUID) AS GUID 

                , abaPalettenPosChargen.Timestamp AS Timestamp 
                , abaPalettenPos.StID AS StID 
                , abaPalettenPos.Artikelnummer AS Artikelnummer 
                , abaPalettenPos.AuspraegungID AS AuspraegungID 
                , CASE ISNULL(abaPaletten.IstInBestand, 0) 
                  WHEN 0 THEN 0 
                  ELSE(abaPalettenPos.Menge) 
                  END AS Menge 
                , CASE ISNULL(abaPaletten.IstInBestand, 0) 
                  WHEN 0 THEN 0 
                  ELSE(abaPalettenPos.MengeBasis) 
                  END AS MengeBasis 
                , CASE ISNULL(abaPaletten.IstInBestand, 0) 
                  WHEN 0 THEN 0 
                  ELSE(abaPalettenPos.MengeHandelseinheiten) 
                  END AS MengeHandelseinheiten 
                , abaPalettenPos.Mengeneinheit AS Mengeneinheit 
                , abaPalettenPos.MengeBasisEinheit AS MengeBasisEinheit 
                , abaPalettenPos.MengeBasisNKS AS MengeBasisNKS 
                , abaPalettenPosChargen.Charge AS Charge 
                , CASE ISNULL(abaPaletten.IstInBestand, 0) 
                  WHEN 0 THEN 0 
                  ELSE(abaPalettenPosChargen.Menge) 
                  END AS MengeCharge 
                , (SELECT STUFF(( 
                		SELECT ',' + ISNULL(ppc.Charge, '') + ' (' + CONVERT(varchar(20), ISNULL(ppc.Menge, 0)) + ')' 
                		FROM abaPalettenPosChargen ppc WITH(ReadUnCommitted) 
                		WHERE ppc.Mandant = abaPalettenPos.Mandant AND ppc.Versandeinheit = abaPalettenPos.Versandeinheit 
                		AND ppc.Belegjahr = abaPalettenPos.Belegjahr AND ppc.StID = abaPalettenPos.StID 
                		ORDER BY ppc.AnzeigeIndex, ppc.Charge 
                		FOR XML PATH('') 
                 ), 1, 1, '')) AS Chargen 
                FROM abaPaletten WITH(ReadUnCommitted) 
                INNER JOIN abaPalettenPos WITH(ReadUnCommitted) 
                    ON abaPaletten.Mandant = abaPalettenPos.Mandant 
                    AND abaPaletten.Versandeinheit = abaPalettenPos.Versandeinheit 
                    AND abaPaletten.Belegjahr = abaPalettenPos.Belegjahr 
                INNER JOIN abaPalettenPosChargen WITH(ReadUnCommitted) 
                    ON abaPalettenPos.Mandant = abaPalettenPosChargen.Mandant 
                    AND abaPalettenPos.Versandeinheit = abaPalettenPosChargen.Versandeinheit 
                    AND abaPalettenPos.Belegjahr = abaPalettenPosChargen.Belegjahr 
                    AND abaPalettenPos.StID = abaPalettenPosChargen.StID 
                LEFT JOIN ELBELORLagerplaetze WITH(ReadUnCommitted) 
                    ON abaPaletten.Mandant = ELBELORLagerplaetze.Mandant 
                    AND abaPaletten.LagerplatzID = ELBELORLagerplaetze.PlatzID 
                WHERE abaPalettenPos.Mandant = @Mandant 
                AND abaPalettenPos.Artikelnummer = @Artikelnummer 
                AND abaPalettenPos.AuspraegungID = @AuspraegungID 
                AND abaPalettenPosChargen.Charge = @Charge";
            var p = new
            {
                Mandant = man.Id,
                Artikelnummer = artikelnummer,
                AuspraegungID = auspraegungId,
                Charge = charge
            };
            // The property names of p match the @ placeholders in the query.
            return man.MainDevice.Query<ChargeVersandeinheitenItem>(sql, p);
        }
    }
}
