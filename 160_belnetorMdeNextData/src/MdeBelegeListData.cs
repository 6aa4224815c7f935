/*
 * Reads list data for mobile data entry documents: inventory count list headers, target document
 * ("Sollbeleg") headers, per-code counts of those headers, a user's recently captured documents,
 * and per-position status with scanned entries attached. The header methods first look up the
 * document type row by its code, then pick a row source: the type's configured view, or on SQLite
 * a built-in subquery that yields the same columns. T-SQL syntax is written first and rewritten
 * for SQLite by string replacement: TOP becomes LIMIT, table hints are dropped and string
 * concatenation changes. GetSollBelegeHeaders uses GetSortierung for its ORDER BY, and
 * GetSollBelegeHeadersAnzahl counts its results.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Data;
using Dapper;

namespace belnetor.MdeNext.Data
{
	public static class MdeBelegeListData
	{
		/// <summary>
		/// GetSollBelegPositionsStatus fills these four placeholders from an anonymous object with
		/// Mandant, sessionId, machineId and mdeBelId.
		/// </summary>
		private const string _clause = "Mandant = @Mandant and SessionId = @SessionID and MachineID = @MachineId and MdeBelID = @MdeBelId";
		/// <summary>
		/// On SQLite this stands in for the configured view. It renames Matchcode, the formatted
		/// delivery date and Referenznummer to Feld1 to Feld3, and counts as AnzahlPositionen only
		/// positions with MengeBasis greater than MengeVerarbeitet. A document appears only when at
		/// least one of its positions has InBearbeitung NULL.
		/// </summary>
		private const string defaultSollBelegQuerySqlite = @"SELECT b.Mandant, b.MachineID, b.SessionID, b.MdeBelID, b.MdeBelegkennzeichen, b.MdeBelegart, b.Standort, b.InBearbeitung, b.SperrStatus, b.FarbeIdHex, b.Matchcode AS Feld1, strftime('%d.%m.%Y', b.Liefertermin) AS Feld2, b.Referenznummer AS Feld3, b.ReferenzBelID, IFNULL((SELECT COUNT(bp.MdeBelId)    FROM abaMdeBelegePositionen bp WHERE bp.MengeBasis > bp.MengeVerarbeitet   AND bp.Mandant = b.Mandant and bp.MachineID = b.MachineID AND bp.SessionID = b.SessionID AND bp.MdeBelID = b.MdeBelID), 0) AS AnzahlPositionen  FROM abaMdeBelege b WHERE b.IstSollBeleg = -1 AND b.IstVerarbeitet = 0 AND b.IstBearbeitet = 0 AND exists (SELECT 1 FROM abaMdeBelegePositionen bp WHERE bp.InBearbeitung IS NULL AND bp.Mandant = b.Mandant and bp.MachineID = b.MachineID AND bp.SessionID = b.SessionID AND bp.MdeBelID = b.MdeBelID)";
		/// <summary>
		/// Unbooked count lists. Standort is the highest USER_Standort among the storage places
		/// linked to the list, and Feld2 reads like "3 Lagerplätze".
		/// </summary>
		private const string defaultIVBelegeSqlite = @"SELECT Mandant, ZaehllisteID AS ReferenzBelID, Zaehlliste AS Feld1 ,(select lo.USER_Standort FROM ELBELORLagerorte lo inner join ELBELORLagerplaetze l on l.Mandant = lo.Mandant and l.Lagerkennung = lo.Lagerkennung inner join abaMdeIVLagerplaetze ml on ml.Mandant = l.Mandant and ml.PlatzID = l.PlatzID  where ml.Mandant = b.Mandant and ml.ZaehllisteID = b.ZaehllisteID order by lo.USER_Standort desc limit 1) as Standort, cast(IFNULL((SELECT COUNT(*) AS Expr1 FROM  abaMdeIVLagerplaetze AS ml WHERE (Mandant = b.Mandant) AND (ZaehllisteID = b.ZaehllisteID)), 0) as text) || ' Lagerplätze' AS Feld2, NULL AS Feld3, strftime('%d.%m.%Y', b.Zaehldatum) AS Feld4, 0 AS ReferenzVorID FROM KHKIVBelege AS b WHERE (IstVerbucht = 0)";

		public static IEnumerable<MdeBelegListItem> GetIVBelegeHeaders(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string standort)
		{
			var mdeBelegart = conn.SelectFirstOrDefault<MdeBelegartenItem>(trans,
				"Kennzeichen=@Kennzeichen", new { Kennzeichen = mdeBelegkennzeichen })
				?? throw new KeyNotFoundException($"MdeBelegart: '{mdeBelegkennzeichen}' not found!");

			// When standort is given, a row with NULL Standort still passes because NULL is
			// replaced by the parameter itself: "A" matches "A" and NULL but not "B".
			var standortFilter = "";
			if (!string.IsNullOrWhiteSpace(standort))
				standortFilter = conn.DBEngine() == DatabaseEngine.SQLite ? " and IFNULL(Standort, @standort) = @standort" : " and ISNULL(Standort, @standort) = @standort";

			// On SQLite the configured view is ignored, so the empty-view check below can throw
			// only on other engines.
			var view = mdeBelegart.SollbelegView;
			if (conn.DBEngine() == DatabaseEngine.SQLite)
				view = $"({defaultIVBelegeSqlite}) v";

			if (string.IsNullOrWhiteSpace(view))
				throw new ArgumentException($"MdeBelegart: '{mdeBelegkennzeichen}'. Kein IVBeleg Datenherkunft definiert.");

			var query = $"select * from {view} where Mandant = @manId {standortFilter}";
			var result = conn.Query<MdeBelegListItem>(query, new { manId, standort }, trans);

			return result;
		}

		public static IEnumerable<MdeBelegListItem> GetSollBelegeHeaders(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen, string user, string standort)
		{
			var mdeBelegart = conn.SelectFirstOrDefault<MdeBelegartenItem>(trans,
				"Kennzeichen = @Kennzeichen", new { Kennzeichen = mdeBelegkennzeichen })
				?? throw new KeyNotFoundException($"MdeBelegart: '{mdeBelegkennzeichen}' not found!");

			var view = mdeBelegart.SollbelegView;
			if (conn.DBEngine() == DatabaseEngine.SQLite)
				view = $"({defaultSollBelegQuerySqlite}) v";

			string standortFilter = "";
			if (!string.IsNullOrWhiteSpace(standort))
				standortFilter =  conn.DBEngine() == DatabaseEngine.SQLite ? " and IFNULL(Standort, @standort) = @standort" : " and ISNULL(Standort, @standort) = @standort";

			if (string.IsNullOrWhiteSpace(view))
				throw new ArgumentException($"MdeBelegart: '{mdeBelegkennzeichen}'. Kein Sollbelege Datenherkunft definiert.");

			// The SQL filter is only a coarse substring match on the lock text with backslashes
			// removed. The exact check runs in memory below.
			var query = $@"select * from {view} where Mandant = @manId  and (InBearbeitung IS NULL OR replace(InBearbeitung, '\', '') like '%' + @user + '%') and MdeBelegkennzeichen = @mdeBelegkennzeichen{standortFilter} order by {GetSortierung(conn, trans, manId, mdeBelegkennzeichen)}";
			if (conn.DBEngine() == DatabaseEngine.SQLite)
				query = query.Replace("'%' + @user + '%'", "'%' || @user || '%'");
			// Backslashes are stripped from the user as well, so "ab\cd" matches a stored "ab\cd"
			// once both sides become "abcd".
			var result = conn.Query<MdeBelegListItem>(query, new { manId, user = user.Replace("\\", ""), mdeBelegkennzeichen, standort }, trans);

			// This is the exact test. The lock text is split on commas, and each entry is trimmed
			// and lower-cased. A user "ann" passes the SQL LIKE against "johann" but is dropped
			// here.
			return result.Where(a => string.IsNullOrEmpty(a.InBearbeitung) ||
									 a.InBearbeitung.Replace("\\", "").Split(',').Select(x => x.Trim().ToLower()).Contains(user.Replace("\\", "").ToLower()));
		}
		/// <summary>
		/// Each code runs a full header query and enumerates it to count. A code whose query
		/// throws, such as an unknown type or one with no view, is left out of the list.
		/// </summary>
		public static IEnumerable<SollBelegeCounter> GetSollBelegeHeadersAnzahl(IDbConnection conn, IDbTransaction trans, short manId, IEnumerable<string> mdeBelegkennzeichens, string user, string standort)
		{
			var list = new List<SollBelegeCounter>();
			foreach (var k in mdeBelegkennzeichens)
			{
				try
				{ list.Add(new SollBelegeCounter { Kennzeichen = k, Anzahl = GetSollBelegeHeaders(conn, trans, manId, k, user, standort).Count() }); }
				catch { }
			}
			return list;
		}
		public static IEnumerable<MdeBelegListItem> GetErfassteBelegeHeaders(IDbConnection conn, IDbTransaction trans, short manId, string user)
		{
			// The view comes from the user's row in abaMdeUser. A missing or blank view yields an
			// empty result instead of an error.
			var view = conn.ExecuteScalar<string>("select IstBelegView from abaMdeUser where UserName = @user", new { user }, trans);
			if (string.IsNullOrWhiteSpace(view))
				return Enumerable.Empty<MdeBelegListItem>();

			// Returns at most the 20 newest documents, by descending MdeBelID, that this user
			// captured.
			var query = $@"select top 20 * from {view} where Mandant = @manId  and MdeErfasser = @user order by MdeBelID desc";
			if (conn.DBEngine() == DatabaseEngine.SQLite)
			{
				query = query.Replace("select top 20", "select");
				query += " limit 20";
			}
			return conn.Query<MdeBelegListItem>(query, new { manId, user }, trans);
		}
		public static IEnumerable<MdeBelegPosition> GetSollBelegPositionsStatus(IDbConnection conn, IDbTransaction trans, short manId, int sessionId, string machineId, long mdeBelId)
		{
			var query = $@"select MdeBelPosID, InBearbeitung, SperrStatus, MengeVerarbeitet, BearbeitetVon from abaMdeBelegePositionen with (readuncommitted) where {_clause}";
			if (conn.DBEngine() == DatabaseEngine.SQLite)
			{
				query = query.Replace("with (readuncommitted)", "");
			}
			// Dapper buffers Query results by default, so the position objects changed in the loop
			// below are the ones returned.
			var positions = conn.Query<MdeBelegPosition>(query, new { Mandant = manId, sessionId, machineId, mdeBelId }, trans);

			// Scanned entries are fetched once for the whole document and then matched to
			// positions by SollBelegMdeBelPosId.
			var scanned = GescanntePositionenData.Get4SollBeleg(conn, trans, manId, machineId, mdeBelId);

			foreach (var item in positions)
			{
				var temp = scanned.Where(a => a.SollBelegMdeBelPosId == item.MdeBelPosID).ToList();
				if (temp.Any())
					item.GescanntePositionen.AddRange(temp);
			}

			return positions;
		}
		/// <summary>
		/// Reads the sort setting for a document code. Rows for the given Mandant sort ahead of
		/// Mandant 0, and Bereich must be '*' or contain the code. Semicolons become commas, so
		/// "Liefertermin;Feld1" yields the ORDER BY list "Liefertermin,Feld1". With no setting, the
		/// default order is used.
		/// </summary>
		private static string GetSortierung(IDbConnection conn, IDbTransaction trans, short manId, string mdeBelegkennzeichen)
		{
			var query = $@"select top 1 e.Wert from abaEigenschaften e with (readuncommitted)
							where e.Mandant in (0, {manId}) and e.Eigenschaft = 10100 
							and (e.Bereich = '*' or e.Bereich like @bereich) order by e.Mandant desc, e.Bereich desc";
			if (conn.DBEngine() == DatabaseEngine.SQLite)
			{
				query = query.Replace("select top 1", "select");
				query = query.Replace("isnull(", "ifnull(");
				query = query.Replace("with (readuncommitted)", "");
				query += " limit 1";
			}
			var sort = conn.QueryFirstOrDefault<string>(query, new { bereich = $"%{mdeBelegkennzeichen}%" }, trans);

			if (!string.IsNullOrWhiteSpace(sort))
				return sort.Replace(";", ",");

			return " Liefertermin, ReferenzBelId";
		}
	}
}
