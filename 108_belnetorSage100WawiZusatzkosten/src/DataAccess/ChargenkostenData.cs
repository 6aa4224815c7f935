/*
 * Sums additional costs from the split table per document position and batch, and scales each
 * position's costs by the batch's share of the position quantity. The single-item overload encodes
 * article number, variant ID and batch into one key string and delegates to the list overload. The
 * list overload runs one CTE query against either the sales (VK) or the purchase (EK) table set,
 * chosen by Erfassungsart. Keys must have the form 'Artikelnummer::AuspraegungID::Charge',
 * matching what the SQL concatenates from the position and batch columns.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using Dapper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
	public static class ChargenkostenData
	{


		#region " GetBelegeChargenkosten (Einzel) "

		/// <summary>
		/// Gibt die BelegeChargenkosten-Items für ein Belegposition anhand Artikelnr, AuspraegungsId und Charge
		/// </summary>
		/// <param name="man"></param>
		/// <param name="artikelnummer"></param>
		/// <param name="auspraegungId"></param>
		/// <param name="charge"></param>
		/// <param name="erfassungsart"></param>
		/// <returns></returns>
		public static List<BelegeZusatzkostenChargenItem> GetBelegeChargenkosten(Mandant man, string artikelnummer, int auspraegungId, string charge, Erfassungsart erfassungsart)
		{

			// string.Join gives, for example, 'A100::3::CH7' for article A100, variant 3 and batch
			// CH7; a null batch becomes an empty segment, 'A100::3::'.
			var artChargenList = new List<string>() { string.Join(@"::", artikelnummer, auspraegungId, charge) };
			return GetBelegeChargenkosten(man, artChargenList, erfassungsart);
		}

		#endregion

		#region " GetBelegeChargenkosten (Mehrfach) "

		/// <summary>
		/// Gibt die BelegeChargenkosten-Items für ein Belegpositionliste anhand von Artikelnr, AuspraegungsId und Chargen
		/// </summary>
		/// <param name="man"></param>
		/// <param name="artChargenList"></param>
		/// <param name="erfassungsart"></param>
		/// <returns></returns>
		public static List<BelegeZusatzkostenChargenItem> GetBelegeChargenkosten(Mandant man, List<string> artChargenList, Erfassungsart erfassungsart)
		{
			// A null list is treated like an empty one instead of failing later at ToArray.
			if (artChargenList == null) artChargenList = new List<string>();
			try
			{
				string zuskoTable = "abaVKBelegeZusatzkosten";
				string zuskoSplitTable = "abaVKBelegeZusatzkostenSplit";
				string bpTable = "KHKVKBelegePositionen";
				string bpChTable = "KHKVKBelegePositionenChargen";
				// Any Erfassungsart other than EKErfassung uses the VK tables.
				if (erfassungsart == Erfassungsart.EKErfassung)
				{
					zuskoTable = "abaEKBelegeZusatzkosten";
					zuskoSplitTable = "abaEKBelegeZusatzkostenSplit";
					bpTable = "KHKEKBelegePositionen";
					bpChTable = "KHKEKBelegePositionenChargen";
				}

				List<BelegeZusatzkostenChargenItem> belegeZkArtChgItemList = new List<BelegeZusatzkostenChargenItem>();

				// Wichtig: bei den where-clauses ist auf Spaltenorder bei Clustered Indices zu achten, um starke Verlangsamungen zu vermeiden
				// (bestätigt bei TK 95392: Wechsel von In-Abfrage auf like-Abfrage ergab 50% Faktor der Gesamtlaufzeit)
				var artChargenWhere = @"bp.Mandant = @Mandant " +
					" AND ( bp.Artikelnummer + '::' + CAST(bp.AuspraegungID AS varchar(20)) + '::' + bpc.Charge IN " +
					" @ArtikelChargen " +
					")";

				// ctePos yields one row per position and batch, taken from batch rows with
				// BelPosStID 0 and nonzero quantity of positions that have split cost rows. Its
				// factor is the batch quantity divided by the position's base quantity, or 0 when
				// that is 0 or null; for example, base quantity 10 and batch quantity 4 give 0.4.
				string sql = " ; WITH ctePos ( RowNumber , Erfassungsart , Mandant, BelID, BelPosId, Artikelnummer, AuspraegungID, PosMengeBasis " +
					" , Charge, MengeCharge, FaktorChargenmenge ) AS " +
					" ( SELECT ROW_NUMBER() OVER(ORDER BY bp.Mandant) AS RowNumber " +
					" , @Erfassungsart AS Erfassungsart " +
					" , bp.Mandant, bp.BelID, bp.BelPosId " +
					" , MIN(bp.Artikelnummer) AS Artikelnummer, MIN(bp.AuspraegungID) AS AuspraegungID " +
					" , MIN(bp.MengeBasis) AS PosMengeBasis " +
					" , MIN(bpc.Charge) AS Charge " +
					" , MIN(bpc.Menge) AS MengeCharge " +
					" , CASE MIN(ISNULL(bp.MengeBasis, 0)) " +
					" WHEN 0 THEN 0 ELSE (1 * (MIN(bpc.Menge) / MIN(bp.MengeBasis))) END AS FaktorChargenmenge " +
					$" FROM {zuskoSplitTable}  zkSplit  WITH (ReadUncommitted)" +
					$" INNER JOIN {bpChTable}  bpc  WITH (ReadUncommitted)" +
					@"  ON bpc.Mandant = zkSplit.Mandant AND bpc.BelPosId = zkSplit.BelPosID AND bpc.BelPosStID = 0 AND bpc.Menge != 0 " +
					$" INNER JOIN {bpTable}  bp  WITH (ReadUncommitted)" +
					@"  ON bp.Mandant = bpc.Mandant AND bp.BelPosId = bpc.BelPosID " +
					" WHERE " + artChargenWhere +
					" GROUP BY bp.Mandant, bp.BelID, bp.BelPosId, bpc.Charge " +
					" ) ";
				// Joins each position-batch row back to its split cost rows and their cost header
				// and groups per cost type. KostenBetragEwPos is the position's total for that
				// cost type and KostenBetragEwCharge is that total weighted by the factor, for
				// example 50 × 0.4 = 20.
				sql += " SELECT MIN(ctePos.RowNumber) AS RowNumberCte, MIN(ctePos.Erfassungsart) AS Erfassungsart, MIN(ctePos.Mandant) AS Mandant " +
					" , MIN(ctePos.BelID) AS BelID, MIN(ctePos.BelPosId) AS BelPosId, MIN(ctePos.Artikelnummer) AS Artikelnummer, MIN(ctePos.AuspraegungID) AS AuspraegungID" +
					" , MIN(ctePos.PosMengeBasis) AS PosMengeBasis " +
					" , MIN(ctePos.Charge) AS Charge, MIN(ctePos.MengeCharge) AS MengeCharge " +
					" , MIN(ctePos.FaktorChargenmenge) AS FaktorChargenmenge " +
					" , MIN(zk.Kostenart) AS Kostenart , MIN(zk.Bezeichnung) AS KostenartBezeichnung " +
					" , SUM(zkSplit.BetragEW) AS KostenBetragEwPos , SUM(zkSplit.BetragEW * ctePos.FaktorChargenmenge) AS KostenBetragEwCharge " +
					@" FROM ctePos " +
					$" INNER JOIN {zuskoSplitTable}  zkSplit  WITH (ReadUncommitted)" +
					" ON zkSplit.Mandant = ctePos.Mandant AND zkSplit.BelPosID = ctePos.BelPosId " +
					$" INNER JOIN {zuskoTable}  zk  WITH (ReadUncommitted)" +
					@" ON zk.Mandant = zkSplit.Mandant AND zk.BelID = zkSplit.BelID AND zk.ID = zkSplit.ID " +
					" WHERE 1=1 " +
					" GROUP BY ctePos.RowNumber, ctePos.Mandant, ctePos.Erfassungsart, ctePos.BelID, ctePos.BelPosId, ctePos.Charge, zk.Kostenart" +
					" ORDER BY ctePos.RowNumber";

				// Erfassungsart is bound as a parameter and echoed into every result row.
				var parameters = new
				{
					Erfassungsart = erfassungsart,
					Mandant = man.Id
					,
					ArtikelChargen = artChargenList.ToArray()
				};

				// The result is copied into a new list that is returned; failures are logged and
				// rethrown.
				var result = GenericDeviceDapper.Query<BelegeZusatzkostenChargenItem>(man.MainDevice, sql, parameters);
				belegeZkArtChgItemList.AddRange(result);

				return belegeZkArtChgItemList;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		#endregion


	}
}
