/*
 * Loads one manufacturing-order position together with the header data of its order, the variant
 * display texts of both the order and the position, and the lot-tracking flag of the article used
 * as the position's resource. A single SQL statement joins the order header, its positions, the
 * variant tables (aliased twice, once for the header and once for the position) and the article
 * table, filtered by client, order id and position id. Dapper maps the row onto
 * AnalysenMerkmaleMainFaBelegPositionItem.
 */
using Renlarex.OfficeLine;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Dapper;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Data
{
    /// <summary>
    /// Stateless query helper; every call runs its own statement on the client's main device.
    /// </summary>
    public static class PpsFaBelegeData
    {
        /// <summary>
        /// Only positions with resource type 'MA' whose article has a non-zero Chargenpflicht
        /// produce a row, because both conditions sit in the WHERE clause and the article join is
        /// an INNER JOIN.
        /// </summary>
        public static AnalysenMerkmaleMainFaBelegPositionItem Get(Mandant man, int belId, int belPosId)
        {
            // The variant joins are LEFT JOINs, so the text columns stay empty when no variant is
            // set, while a missing article drops the row entirely.
            string script = @"SELECT ELBELORPpsFaBelege.Mandant, ELBELORPpsFaBelege.BelID, ELBELORPpsFaBelege.Artikelnummer, ELBELORPpsFaBelege.Matchcode 
, ELBELORVariantenAuspraegungen.Auspraegung1, ELBELORVariantenAuspraegungen.Auspraegung2 
, ELBELORPpsFaBelege.Variante, ELBELORPpsFaBelege.AuspraegungID 
, ELBELORVariantenAnzeigeTexte.AuspraegungText AS ArtikelAuspraegungText 
, ELBELORPpsFaBelege.IstEingelastet, ELBELORPpsFaBelege.IstBegonnen, ELBELORPpsFaBelege.IstBeendet, ELBELORPpsFaBelege.Aktiv 
, ELBELORPpsFaBelegePositionen.BelPosID, ELBELORPpsFaBelegePositionen.Position, ELBELORPpsFaBelegePositionen.RessourceTyp 
, ELBELORPpsFaBelegePositionen.RessourceNummer, ELBELORPpsFaBelegePositionen.Matchcode AS PosMatchcode 
, ELBELORPpsFaBelegePositionen.AuspraegungID AS PosAuspraegungID 
, VariantenAnzeigeTextePos.AuspraegungText AS PosAuspraegungText 
, ELBELORPpsFaBelegePositionen.Materialteileart 
, ArtikelPos.Chargenpflicht
FROM ELBELORPpsFaBelege WITH(ReadUncommitted)
INNER JOIN ELBELORPpsFaBelegePositionen WITH(ReadUncommitted) 
  ON ELBELORPpsFaBelegePositionen.BelID=ELBELORPpsFaBelege.BelID AND ELBELORPpsFaBelegePositionen.Mandant=ELBELORPpsFaBelege.Mandant
LEFT JOIN ELBELORVariantenAuspraegungen with (readuncommitted) 
   ON ELBELORPpsFaBelege.AuspraegungID=ELBELORVariantenAuspraegungen.AuspraegungID 
   AND ELBELORPpsFaBelege.Mandant=ELBELORVariantenAuspraegungen.Mandant
LEFT JOIN ELBELORVariantenAnzeigeTexte with (readuncommitted) 
   ON ELBELORVariantenAuspraegungen.AuspraegungID=ELBELORVariantenAnzeigeTexte.AuspraegungID 
   AND ELBELORVariantenAuspraegungen.Mandant=ELBELORVariantenAnzeigeTexte.Mandant
LEFT JOIN ELBELORVariantenAuspraegungen AS VariantenAuspraegungenPos with (readuncommitted) 
   ON ELBELORPpsFaBelegePositionen.AuspraegungID=VariantenAuspraegungenPos.AuspraegungID 
   AND ELBELORPpsFaBelegePositionen.Mandant=VariantenAuspraegungenPos.Mandant
LEFT JOIN ELBELORVariantenAnzeigeTexte AS VariantenAnzeigeTextePos with (readuncommitted) 
   ON VariantenAuspraegungenPos.AuspraegungID=VariantenAnzeigeTextePos.AuspraegungID 
   AND VariantenAuspraegungenPos.Mandant=VariantenAnzeigeTextePos.Mandant
INNER JOIN ELBELORArtikel AS ArtikelPos with (readuncommitted) 
   ON ArtikelPos.Artikelnummer=ELBELORPpsFaBelegePositionen.Ressourcenummer 
   AND ArtikelPos.Mandant=ELBELORPpsFaBelegePositionen.Mandant
WHERE ELBELORPpsFaBelege.Mandant = @Mandant AND ELBELORPpsFaBelege.BelID = @BelID AND ELBELORPpsFaBelegePositionen.BelPosID = @BelPosID
AND ELBELORPpsFaBelegePositionen.RessourceTyp = 'MA' AND ArtikelPos.Chargenpflicht <> 0";
            // The anonymous object supplies the @Mandant, @BelID and @BelPosID parameters, so no
            // caller values are concatenated into the SQL.
            var anal = GenericDeviceDapper.QueryFirstOrDefault<AnalysenMerkmaleMainFaBelegPositionItem>(man.MainDevice, script, new { Mandant = man.Id, BelId = belId, BelPosId = belPosId });
            // The caller must handle the case where no row matched the filters.
            return anal;
        }
    }
}
