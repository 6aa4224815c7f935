/*
 * Loads the header and the position of one PPS resource entry, found by BelPosID within the
 * caller's Mandant, into an AnalysenMerkmaleMainRessourcenPosItem. The same query adds the variant
 * display texts of header and position and the Chargenpflicht flag of the resource article. A
 * position whose resource number has no ELBELORArtikel row, or whose article has Chargenpflicht 0,
 * gives no result.
 */
#nullable enable
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
    /// <summary>
    /// Holds no state; each call runs a single query on man.MainDevice.
    /// </summary>
    public static class PpsRessourcenData
    {
        /// <summary>
        /// Returns null when no row qualifies, because QueryFirstOrDefault yields the default value
        /// when there are no rows.
        /// </summary>
        public static AnalysenMerkmaleMainRessourcenPosItem Get(Mandant man, int belPosId)
        {
            // The header joins the position on article, variant, header variant value and Mandant.
            // The variant display texts are LEFT JOINs, so missing texts only yield null columns.
            // The inner join to ELBELORArtikel on Ressourcenummer, filtered by Chargenpflicht <> 0,
            // drops positions whose resource is not a batch-tracked article.
            string sql = @"SELECT ELBELORPpsRessourcenkopf.Mandant, ELBELORPpsRessourcenkopf.Artikelnummer, ELBELORPpsRessourcenkopf.Matchcode 
, ELBELORPpsRessourcenKopf.Status, ELBELORPpsRessourcenkopf.Variante, ELBELORPpsRessourcenkopf.AuspraegungID 
, ELBELORVariantenAnzeigeTexte.AuspraegungText AS ArtikelAuspraegungText 
, ELBELORPpsRessourcenPositionen.BelPosID, ELBELORPpsRessourcenPositionen.Position, ELBELORPpsRessourcenPositionen.Ressourcetyp 
, ELBELORPpsRessourcenPositionen.Ressourcenummer, ELBELORPpsRessourcenPositionen.Matchcode AS RessourceMatchcode 
, ELBELORPpsRessourcenPositionen.PosVariante 
, ELBELORPpsRessourcenPositionen.AuspraegungID AS RessourceAuspraegungID 
, VariantenAnzeigeTextePos.AuspraegungText AS RessourceAuspraegungText 
, ELBELORPpsRessourcenPositionen.Materialteileart, ELBELORPpsRessourcenPositionen.Auspraegungstyp 
, ArtikelPos.Chargenpflicht 
FROM ELBELORPpsRessourcenkopf with (readuncommitted) 
 INNER JOIN ELBELORPpsRessourcenPositionen with (readuncommitted) 
   ON ELBELORPpsRessourcenPositionen.Artikelnummer=ELBELORPpsRessourcenkopf.Artikelnummer 
   AND ELBELORPpsRessourcenPositionen.Variante=ELBELORPpsRessourcenkopf.Variante 
   AND ELBELORPpsRessourcenPositionen.AuspraegungIDKopf=ELBELORPpsRessourcenkopf.AuspraegungID 
   AND ELBELORPpsRessourcenPositionen.Mandant=ELBELORPpsRessourcenkopf.Mandant 
 LEFT JOIN ELBELORVariantenAuspraegungen with (readuncommitted) 
   ON ELBELORPpsRessourcenkopf.AuspraegungID=ELBELORVariantenAuspraegungen.AuspraegungID 
   AND ELBELORPpsRessourcenkopf.Mandant=ELBELORVariantenAuspraegungen.Mandant 
 LEFT JOIN ELBELORVariantenAnzeigeTexte with (readuncommitted) 
   ON ELBELORVariantenAuspraegungen.AuspraegungID=ELBELORVariantenAnzeigeTexte.AuspraegungID 
   AND ELBELORVariantenAuspraegungen.Mandant=ELBELORVariantenAnzeigeTexte.Mandant 
 LEFT JOIN ELBELORVariantenAuspraegungen AS VariantenAuspraegungenPos with (readuncommitted) 
   ON ELBELORPpsRessourcenPositionen.AuspraegungID=VariantenAuspraegungenPos.AuspraegungID 
   AND ELBELORPpsRessourcenPositionen.Mandant=VariantenAuspraegungenPos.Mandant 
 LEFT JOIN ELBELORVariantenAnzeigeTexte AS VariantenAnzeigeTextePos with (readuncommitted) 
   ON VariantenAuspraegungenPos.AuspraegungID=VariantenAnzeigeTextePos.AuspraegungID 
   AND VariantenAuspraegungenPos.Mandant=VariantenAnzeigeTextePos.Mandant 
 INNER JOIN ELBELORArtikel AS ArtikelPos with (readuncommitted) 
   ON ArtikelPos.Artikelnummer=ELBELORPpsRessourcenPositionen.Ressourcenummer 
   AND ArtikelPos.Mandant=ELBELORPpsRessourcenPositionen.Mandant 
WHERE ELBELORPpsRessourcenkopf.Mandant = @Mandant 
AND ELBELORPpsRessourcenPositionen.BelPosID = @BelPosID 
AND ArtikelPos.Chargenpflicht <> 0";

            // If the joins return several rows, only the first is mapped, and the query has no
            // ORDER BY to decide which row that is. Aliases such as RessourceMatchcode and
            // RessourceAuspraegungID keep header and position columns of the same name apart,
            // because Dapper maps columns to properties by name.
            var res = man.MainDevice.QueryFirstOrDefault<AnalysenMerkmaleMainRessourcenPosItem>( sql, new { Mandant = man.Id, BelPosID = belPosId });
            return res;
        }
    }
}
