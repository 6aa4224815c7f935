/*
 * Loads the characteristics assigned to an article variant and attaches each one's master
 * definition. The first overload reads the assignments and passes their MerkmalIDs to the second
 * overload, which runs one "in" query. It then links each result back to its assignment by
 * MerkmalID.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Dapper;

namespace belnetor.Mde.Next.Data
{
	public static class ArtikelAnalysenMerkmaleData
	{
		public static IEnumerable<ArtikelAnalysenMerkmaleItem> Get(IDbConnection conn, IDbTransaction trans, short manId,
			string artikelnummer, int auspraegungId)
		{
			// Only rows whose Aktiv and MDE flags equal -1 are returned.
			var sql = @"select *
                      from abaArtikelAnalysenMerkmale
                      where Mandant = @manId
                        and Artikelnummer = @artikelnummer
                        and AuspraegungID = @auspraegungId
                        and Aktiv = -1
                        and MDE = -1";

			// Buffered is true, so items is a materialized list; the AnalysenMerkmaleItem
			// assignments below persist in the returned objects instead of being lost on a
			// re-query.
			var items = conn.Query<ArtikelAnalysenMerkmaleItem>(sql, new { manId, artikelnummer, auspraegungId}, trans, true);

			var merkmale = Get(conn, trans, manId, items.Select(x => x.MerkmalID).ToArray());

			foreach (var item in items)
			{
				// An assignment without a matching master row keeps a null AnalysenMerkmaleItem.
				item.AnalysenMerkmaleItem = merkmale.FirstOrDefault(x => x.MerkmalID == item.MerkmalID);
			}

			return items;
		}

		public static IEnumerable<AnalysenMerkmaleItem> Get(IDbConnection conn, IDbTransaction trans, short manId, int[] merkmalIds)
		{
			var sql = @"select *
                      from abaAnalysenMerkmale 
                      where Mandant = @manId
                        and MerkmalID in @merkmalIds";

			var items = conn.Query<AnalysenMerkmaleItem>(sql, new { manId, merkmalIds }, trans, true);
			return items;
		}
	}
}
