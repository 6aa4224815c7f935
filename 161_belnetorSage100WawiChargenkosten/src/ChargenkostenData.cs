/*
 * Collects additional costs that were split onto document positions and apportions them to the
 * batches on those positions. Sales tables are used, and the purchase tables replace them when
 * Erfassungsart.Einkauf is requested. The SQL first builds one row per position and batch with the
 * batch's share of the position quantity. It then sums the signed cost amounts per cost type, both
 * for the whole position and scaled to the batch.
 */
using System;
using System.Collections.Generic;
using belnetor.Chargenkosten.Entities;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Chargenkosten.Data
{

    public static class ChargenkostenData
    {

        /// <summary>
        /// Builds one "artikelnummer::auspraegungId::charge" key, for example "4711::3::A1". The
        /// SQL compares keys in this same form against the concatenated position and batch columns.
        /// </summary>
        public static List<BelegeZusatzkostenChargenItem> GetBelegeChargenkosten(Mandant man, string artikelnummer, int auspraegungId, string charge, Erfassungsart erfassungsart)
        {
            var artChargenList = new List<string> { string.Join("::", artikelnummer, auspraegungId, charge) };

            return GetBelegeChargenkosten(man, artChargenList, erfassungsart);
        }

        public static List<BelegeZusatzkostenChargenItem> GetBelegeChargenkosten(Mandant man, List<string> artChargenList, Erfassungsart erfassungsart)
        {
            // A null key list is treated as an empty one.
            if (artChargenList == null)
                artChargenList = new List<string>();

            try
            {
                var tableNameToCheck = Constants.TabellenNamen.AbaVkBelegeZusatzkosten;
                var tableZusatzkostenSplit = Constants.TabellenNamen.AbaVkBelegeZusatzkostenSplit;
                var tableBelegPositionen = Constants.TabellenNamen.ElbelorVkBelegePositionen;
                var tableBelegPositionenChagen = Constants.TabellenNamen.ElbelorVkBelegePositionenChargen;

                if (erfassungsart == Erfassungsart.Einkauf)         // Einkaufsbelege
                {
                    tableNameToCheck = Constants.TabellenNamen.AbaEkBelegeZusatzkosten;
                    tableZusatzkostenSplit = Constants.TabellenNamen.AbaEkBelegeZusatzkostenSplit;
                    tableBelegPositionen = Constants.TabellenNamen.ElbelorEkBelegePositionen;
                    tableBelegPositionenChagen = Constants.TabellenNamen.ElbelorEkBelegePositionenChargen;
                }

                var result = new List<BelegeZusatzkostenChargenItem>();

                // Checks for the cost table on the client's current connection and transaction. If
                // that table does not exist, the result is an empty list and no query runs.
                if (DataSchemaHelper.ObjectExists(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), tableNameToCheck) == false)
                    return result;

                // Puts the key together from the position's article and variant and the batch
                // row's charge, so it matches the strings built by the caller.
                var whereClause = $"bp.Mandant = @Mandant  AND ( bp.Artikelnummer + '::' + CAST(bp.AuspraegungID AS varchar(20)) + '::' + bpc.Charge IN  @ArtikelChargen )";

                // The leading semicolon ends any earlier statement, which a WITH clause needs. The
                // CTE keeps only batch rows with BelPosStID = 0 and a nonzero quantity, on
                // positions that have split cost rows. Grouping by position and charge collapses
                // duplicates from the split join. FaktorChargenmenge is the charge quantity
                // divided by MengeBasis, with 0 when that is 0 or null. For example, 4 of 10 gives
                // 0.4. WITH (ReadUncommitted) reads without waiting on locks, including
                // uncommitted data.
                var sql = "; WITH ctePos ( RowNumber , Erfassungsart , Mandant, BelID, BelPosId, Artikelnummer, AuspraegungID, PosMengeBasis , Charge, MengeCharge, FaktorChargenmenge ) AS " +
                    $" ( SELECT ROW_NUMBER() OVER(ORDER BY bp.Mandant) AS RowNumber , @Erfassungsart AS Erfassungsart , bp.Mandant, bp.BelID, bp.BelPosId , MIN(bp.Artikelnummer) AS Artikelnummer, MIN(bp.AuspraegungID) AS AuspraegungID , MIN(bp.MengeBasis) AS PosMengeBasis " +
                    " , MIN(bpc.Charge) AS Charge , MIN(bpc.Menge) AS MengeCharge , CASE MIN(ISNULL(bp.MengeBasis, 0))" +
                    " WHEN 0 THEN 0 ELSE (1 * (MIN(bpc.Menge) / MIN(bp.MengeBasis))) END AS FaktorChargenmenge " +
                    $"FROM {tableZusatzkostenSplit}  zkSplit  WITH (ReadUncommitted) " +
                    $" INNER JOIN {tableBelegPositionenChagen}  bpc  WITH (ReadUncommitted) " +
                    $"  ON bpc.Mandant = zkSplit.Mandant AND bpc.BelPosId = zkSplit.BelPosID AND bpc.BelPosStID = 0 AND bpc.Menge != 0" +
                    $" INNER JOIN {tableBelegPositionen}  bp  WITH (ReadUncommitted) " +
                    "  ON bp.Mandant = bpc.Mandant AND bp.BelPosId = bpc.BelPosID " +
                    " WHERE " + whereClause +
                    " GROUP BY bp.Mandant, bp.BelID, bp.BelPosId, bpc.Charge )";


                // Groups per position/batch row and cost type. Each split amount is signed with
                // Wirkung, or with ReferenzWirkung when the cost has a nonzero ReferenzBelID, and
                // null counts as 0. For example, 100 with sign 1 and factor 0.4 gives
                // KostenBetragEwPos 100 and KostenBetragEwCharge 40.
                sql = sql + " SELECT MIN(ctePos.RowNumber) AS RowNumberCte, MIN(ctePos.Erfassungsart) AS Erfassungsart, MIN(ctePos.Mandant) AS Mandant " +
                    " , MIN(ctePos.BelID) AS BelID, MIN(ctePos.BelPosId) AS BelPosId, MIN(ctePos.Artikelnummer) AS Artikelnummer, MIN(ctePos.AuspraegungID) AS AuspraegungID, MIN(ctePos.PosMengeBasis) AS PosMengeBasis " +
                    ", MIN(ctePos.Charge) AS Charge, MIN(ctePos.MengeCharge) AS MengeCharge " +
                    ", MIN(ctePos.FaktorChargenmenge) AS FaktorChargenmenge  " +
                    ", MIN(zk.Kostenart) AS Kostenart " +
                    ", MIN(zk.Bezeichnung) AS KostenartBezeichnung  " +
                    ", SUM(zkSplit.BetragEW * case isnull(zk.ReferenzBelID, 0) when 0 then isnull(zk.Wirkung, 0) else isnull(zk.ReferenzWirkung, 0) end) AS KostenBetragEwPos " +
                    ", SUM(zkSplit.BetragEW * case isnull(zk.ReferenzBelID, 0) when 0 then isnull(zk.Wirkung, 0) else isnull(zk.ReferenzWirkung, 0) end * ctePos.FaktorChargenmenge) AS KostenBetragEwCharge  " +
                    $"FROM ctePos INNER JOIN {tableZusatzkostenSplit}  zkSplit  WITH (ReadUncommitted) " +
                    "  ON zkSplit.Mandant = ctePos.Mandant AND zkSplit.BelPosID = ctePos.BelPosId " +
                    $" INNER JOIN {tableNameToCheck}  zk  WITH (ReadUncommitted) " +
                    "  ON zk.Mandant = zkSplit.Mandant AND zk.BelID = zkSplit.BelID AND zk.ID = zkSplit.ID " +
                    " WHERE 1=1 " +
                    " GROUP BY ctePos.RowNumber, ctePos.Mandant, ctePos.Erfassungsart, ctePos.BelID, ctePos.BelPosId, ctePos.Charge, zk.Kostenart " +
                    " ORDER BY ctePos.RowNumber";


                // The array fills the IN @ArtikelChargen list. Erfassungsart is also sent as a
                // parameter and repeated in every result row.
                var p = new
                {
                    Erfassungsart = erfassungsart,
                    Mandant = man.Id,
                    ArtikelChargen = artChargenList.ToArray()
                };

                var chkList = man.MainDevice.Query<BelegeZusatzkostenChargenItem>(sql, p);

                result.AddRange(chkList);

                return result;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
