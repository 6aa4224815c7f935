/*
 * Reads internal orders from KHKIFAuftraege that have not yet been turned into production orders,
 * and maps each row onto the IFAuftrag field class through a Dapper query. The SQL is built up
 * step by step: optional filters for article range, resource list and delivery dates are added
 * only when their inputs are set. All parameters are always passed, including ones that a filter
 * did not use.
 */
using System;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Pps.Data
{
	public static class FertigungsauftragData
	{
		public class IFAuftrag
		{
			public int BelID;

			public string Artikelnummer;

			public int AuspraegungID;

			public decimal MengeBasis;

			public DateTime Liefertermin;
		}

		public static IEnumerable<IFAuftrag> GetIFAuftraege4Uebernahme(Mandant mandant, string artikelnummerVon, string artikelnummerBis, DateTime lieferdatumVon, DateTime lieferdatumBis, bool nurArtikelMitRessListe)
		{
			string sql = "SELECT BelID, Artikelnummer, AuspraegungID, MengeBasis, Liefertermin FROM KHKIFAuftraege WITH (ReadUnCommitted) \r\n WHERE Mandant = @Mandant";
			// An order counts as taken over when a production order memo contains "Interner FA #"
			// plus its BelID followed by a non-digit. The appended space lets an ID at the memo's
			// end match: BelID 12 matches "Interner FA #12" but not "Interner FA #123".
			sql += " AND NOT EXISTS (SELECT 1 FROM ELBELORPpsFaBelege WITH (ReadUnCommitted)\r\n                       WHERE ELBELORPpsFaBelege.Mandant = KHKIFAuftraege.Mandant\r\n                       AND CONVERT(varchar(4096), ELBELORPpsFaBelege.Memo) + ' ' LIKE '%Interner FA #' + CONVERT(varchar(100), KHKIFAuftraege.BelID) + '[^0-9]%')";
			if (nurArtikelMitRessListe)
			{
				sql += " AND EXISTS (SELECT 1 FROM ELBELORPpsRessourcenkopf WITH (ReadUnCommitted)\r\n                   WHERE ELBELORPpsRessourcenkopf.Mandant = KHKIFAuftraege.Mandant\r\n                   AND ELBELORPpsRessourcenkopf.Artikelnummer = KHKIFAuftraege.Artikelnummer\r\n                   AND ELBELORPpsRessourcenkopf.AuspraegungID = KHKIFAuftraege.AuspraegungID)";
			}
			if (!string.IsNullOrWhiteSpace(artikelnummerVon))
			{
				// Both article bounds are inclusive, and a blank or whitespace bound adds no
				// filter.
				sql += "  AND Artikelnummer >= @ArtikelnummerVon";
			}
			if (!string.IsNullOrWhiteSpace(artikelnummerBis))
			{
				sql += "  AND Artikelnummer <= @ArtikelnummerBis";
			}
			if (DateTimeHelper.IsValidDate(lieferdatumVon))
			{
				// Style 102 renders dates as yyyy.mm.dd strings. Comparing those strings compares
				// calendar days, so the time of day is ignored on both sides.
				sql += "  AND CONVERT(VARCHAR(10), CONVERT(DATETIME, Liefertermin, 102), 102) >= CONVERT(VARCHAR(10), CONVERT(DATETIME, @LieferterminVon, 102), 102)";
			}
			if (DateTimeHelper.IsValidDate(lieferdatumBis))
			{
				sql += "  AND CONVERT(VARCHAR(10), CONVERT(DATETIME, Liefertermin, 102), 102) <= CONVERT(VARCHAR(10), CONVERT(DATETIME, @LieferterminBis, 102), 102)";
			}
			// Results come sorted by delivery date, earliest first.
			sql += " ORDER BY Liefertermin";
			return GenericDeviceDapper.Query<IFAuftrag>(mandant.MainDevice, sql, new
			{
				Mandant = mandant.Id,
				ArtikelnummerVon = artikelnummerVon,
				ArtikelnummerBis = artikelnummerBis,
				LieferterminVon = lieferdatumVon,
				LieferterminBis = lieferdatumBis
			});
		}
	}
}
