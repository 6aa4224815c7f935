/*
 * Static helpers that read and create warehouse data for one client (Mandant) in the tables
 * ELBELORLagerorte, ELBELORLagerplaetze and ELBELORAdressenVerweise through the client's
 * MainDevice. Most methods run one parameterized SQL query with readuncommitted hints, filtered by
 * man.Id, and return the first value or a list. The single-value overloads wrap the array
 * overloads, and the platzId overloads first resolve the Lagerkennung through
 * LagerplatzToLagerkennung and then call the string overload. Creation goes through the entity
 * layer instead: CreateLieferantenLager saves a new Lagerort and then its base Lagerplatz with all
 * three dimensions at 0, which is the same place that GetBasisLagerplatzId looks up.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.Data.Data;
using Renlarex.Core.Collections;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Integration.Lager
{
	public static class LagerData
	{
		/// <summary>
		/// Category of ELBELORAdressenVerweise rows that link an address to a warehouse.
		/// </summary>
		public const int AdressVerweisLager = 43;

		/// <summary>
		/// Gives null when no place with this id exists for the client.
		/// </summary>
		public static string LagerplatzToLagerkennung(Mandant man, int platzId)
		{
			string sql = "select Lagerkennung from ELBELORLagerplaetze with (readuncommitted) where Mandant = @Mandant and PlatzID = @platzId";

			return man.MainDevice.QueryFirstOrDefault<string>(sql, new { Mandant = man.Id, platzId });
		}

		public static string LagerplatzToKurzbezeichnung(Mandant man, int platzId)
		{
			// Wraps the array overload with one id. It yields null when the place is unknown.
			return LagerplatzToKurzbezeichnung(man, new int[] { platzId }).FirstOrDefault();
		}

		public static IEnumerable<string> LagerplatzToKurzbezeichnung(Mandant man, int[] platzIds)
		{
			string sql = "select Kurzbezeichnung from ELBELORLagerplaetze with (readuncommitted) where Mandant = @Mandant and PlatzID in @PlatzIds";

			return man.MainDevice.QueryString(sql, new { Mandant = man.Id, PlatzIds = platzIds });
		}

		public static int KurzbezeichnungToLagerplatz(Mandant man, string kurzbezeichnung)
		{
			// Gives 0 when no place has this short name. If several places share it, the first row
			// returned wins.
			return KurzbezeichnungToLagerplatz(man, new string[] { kurzbezeichnung }).FirstOrDefault();
		}

		public static IEnumerable<int> KurzbezeichnungToLagerplatz(Mandant man, string[] kurzbezeichnungen)
		{
			string sql = "select PlatzID from ELBELORLagerplaetze with (readuncommitted) where Mandant = @Mandant and Kurzbezeichnung in @Kurzbezeichnungen";

			return man.MainDevice.Query<int>(sql, new { Mandant = man.Id, Kurzbezeichnungen = kurzbezeichnungen });
		}

		public static string LagerplatzToPlatzbezeichnung(Mandant man, int platzId)
		{
			return LagerplatzToPlatzbezeichnung(man, new int[] { platzId }).FirstOrDefault();
		}

		public static IEnumerable<string> LagerplatzToPlatzbezeichnung(Mandant man, int[] platzIds)
		{
			string sql = "select Platzbezeichnung from ELBELORLagerplaetze with (readuncommitted) where Mandant = @Mandant and PlatzID in @PlatzIds";

			return man.MainDevice.QueryString(sql, new { Mandant = man.Id, PlatzIds = platzIds });
		}

		/// <summary>
		/// Finds the address linked to a warehouse by a reference row of category
		/// AdressVerweisLager (43), and gives 0 when no such link exists.
		/// </summary>
		public static int GetAdresse(Mandant man, string lagerkennung)
		{
			string sql = "select Adresse from ELBELORAdressenVerweise with (readuncommitted) where Mandant = @Mandant and Kategorie = @AdressVerweisLager and Verweis = @lagerkennung";

			return man.MainDevice.QueryFirstOrDefault<int>(sql, new { Mandant = man.Id, AdressVerweisLager, lagerkennung });
		}

		public static int GetAdresse(Mandant man, int platzId)
		{
			// Runs two queries. For an unknown place the Lagerkennung is null, and the comparison
			// Verweis = null matches no row in SQL, so the result is 0.
			return GetAdresse(man, LagerplatzToLagerkennung(man, platzId));
		}

		public static string GetStandort(Mandant man, string lagerkennung)
		{
			string sql = "select USER_Standort from ELBELORLagerorte with (readuncommitted) where Mandant = @Mandant and Lagerkennung = @lagerkennung";

			return man.MainDevice.QueryFirstOrDefault<string>(sql, new { Mandant = man.Id, lagerkennung });
		}

		public static string GetStandort(Mandant man, int platzId)
		{
			return GetStandort(man, LagerplatzToLagerkennung(man, platzId));
		}

		public static string GetKommissionierzone(Mandant man, string lagerkennung)
		{
			// Any failure of the query, such as a database without the USER_Kommissionierzone
			// column, is logged verbosely and turned into an empty string. A missing row still
			// gives null, not "".
			try
			{
				string sql = "select USER_Kommissionierzone from ELBELORLagerorte with (readuncommitted) where Mandant = @Mandant and Lagerkennung = @lagerkennung";
				return man.MainDevice.QueryFirstOrDefault<string>(sql, new { Mandant = man.Id, lagerkennung });
			}
			catch (Exception ex)
			{
				TraceLog.LogVerbose("Feld USER_Kommissionierzone (Tabelle ELBELORLagerorte/ELBELORLagerplaetze): " + ex.Message);
			}

			return "";
		}

		public static string GetKommissionierzone(Mandant man, int platzId)
		{
			try
			{
				// The place's own zone takes precedence, and the warehouse zone is only used when
				// the place has none. The distinct keyword collapses duplicate rows of the join.
				string sql = "select distinct isnull(lp.USER_Kommissionierzone, lo.USER_Kommissionierzone)  as USER_Kommissionierzone from ELBELORLagerplaetze lp with (readuncommitted) inner join ELBELORLagerorte lo with (readuncommitted) on lo.Mandant = lp.Mandant and lo.Lagerkennung = lp.Lagerkennung where lp.Mandant = @Mandant and lp.PlatzID = @platzId";
				return man.MainDevice.QueryFirstOrDefault<string>(sql, new { Mandant = man.Id, platzId });
			}
			catch (Exception ex)
			{
				TraceLog.LogVerbose("Feld USER_Kommissionierzone (Tabelle ELBELORLagerorte/ELBELORLagerplaetze): " + ex.Message);
			}

			return "";
		}

		public static void CreateLieferantenLager(Mandant man, string lieferant, string matchcode)
		{
			// The supplier number serves as the Lagerkennung. If a warehouse with that key already
			// exists, the method returns at once, so a missing base place is not added in that
			// case.
			LagerorteItem lager = man.MainDevice.Entities.Lagerorte.GetItem(man.Id, lieferant);
			if (lager != null) return;

			lager = man.MainDevice.Entities.Lagerorte.Create(man.Id, lieferant);
			// Cuts the matchcode to 40 characters, so "ABCDEFGHIJ" repeated five times is stored
			// as its first 40 characters.
			lager.Bezeichnung = matchcode.Length <= 40 ? matchcode : matchcode.Substring(0, 40);
			lager.Lagertechnik = "LTD0ST";
			lager.IstDispoLager = false;
			lager.IstFremdlager = true;
			lager.WarenflussKZ = "SWF";
			lager.AnzahlDimension1 = 0;
			lager.AnzahlDimension2 = 0;
			lager.AnzahlDimension3 = 0;
			lager.Aktiv = true;

			// The Lagerort is written to the database before CreateLagerplatz looks up or creates
			// its place.
			lager.Save(EntitySaveOptions.ForceDatabaseSave);

			// The matchcode becomes the Platzbezeichnung of the new base place.
			CreateLagerplatz(man, lieferant, matchcode);
		}

		/// <summary>
		/// Creates the base place (dimensions 0/0/0) of a warehouse only when the same lookup that
		/// GetBasisLagerplatzId uses finds none. This makes repeated calls add no duplicates.
		/// </summary>
		private static void CreateLagerplatz(Mandant man, string lagerkennung, string lagerbezeichnung)
		{
			QueryParameterList queryParameter = new QueryParameterList();
			queryParameter.AddClauseParameter("Mandant", man.Id);
			queryParameter.AddClauseParameter("Lagerkennung", lagerkennung);
			queryParameter.AddClauseParameter("Dimension1", 0);
			queryParameter.AddClauseParameter("Dimension2", 0);
			queryParameter.AddClauseParameter("Dimension3", 0);

			LagerplaetzeItem lagerplatz = man.MainDevice.Entities.Lagerplaetze.GetItem(queryParameter);
			if (lagerplatz != null) return;

			// The new PlatzID is drawn from the id counter for ELBELORLagerplaetze of this client.
			lagerplatz = man.MainDevice.Entities.Lagerplaetze.Create(man.MainDevice.GetTan("ELBELORLagerplaetze", man.Id), man.Id);
			lagerplatz.Lagerkennung = lagerkennung;
			// The short name joins the Lagerkennung and the three dimensions with semicolons, so
			// "70001" becomes "70001;0;0;0".
			lagerplatz.Kurzbezeichnung = lagerkennung + ";0;0;0";
			// Cuts the description to 110 characters.
			lagerplatz.Platzbezeichnung = lagerbezeichnung.Length <= 110 ? lagerbezeichnung : lagerbezeichnung.Substring(0, 110);
			lagerplatz.Dimension1 = 0;
			lagerplatz.Dimension2 = 0;
			lagerplatz.Dimension3 = 0;
			lagerplatz.Dimensionsebene = 0;

			lagerplatz.Save(EntitySaveOptions.ForceDatabaseSave);
		}

		public static int GetHauptWELager(Mandant man)
		{
			// Boolean columns are compared with -1 as the true value, as Aktiv is elsewhere. The
			// query returns the base place of the main goods-receipt warehouse, or 0 if none is
			// flagged; with several flagged warehouses the first row wins.
			string sql = "select lp.PlatzID from ELBELORLagerorte lo with (readuncommitted) inner join ELBELORLagerplaetze lp with (readuncommitted) on lo.Mandant = lp.Mandant and lo.Lagerkennung = lp.Lagerkennung where lo.Mandant = @manId and lo.IstHauptWELager = -1 and lp.Dimension1 = 0 and lp.Dimension2 = 0 and lp.Dimension3 = 0";

			return man.MainDevice.QueryFirstOrDefault<int>(sql, new { manId = man.Id });
		}

		public static int GetBasisLagerplatzId(Mandant man, string lagerkennung)
		{
			QueryParameterList queryParameter = new QueryParameterList();
			queryParameter.AddClauseParameter("Mandant", man.Id);
			queryParameter.AddClauseParameter("Lagerkennung", lagerkennung);
			queryParameter.AddClauseParameter("Dimension1", 0);
			queryParameter.AddClauseParameter("Dimension2", 0);
			queryParameter.AddClauseParameter("Dimension3", 0);

			LagerplaetzeItem lagerplatz = man.MainDevice.Entities.Lagerplaetze.GetItem(queryParameter);
			// Gives 0 when the warehouse has no base place.
			return lagerplatz?.PlatzID ?? 0;
		}

		public static List<int> GetLagerplaetzeByStandort(Mandant man, string standort)
		{
			// When the USER_Standort column does not exist, the method returns an empty list
			// instead of querying.
			if (!man.MainDevice.RealConnection().ColumnExists(man.MainDevice.RealTransaction(), "ELBELORLagerorte", "USER_Standort")) return new List<int>();

			// Warehouses without a Standort are matched by the value 'ohne'. Only unlocked places
			// of active warehouses are returned.
			string sql = "select distinct lp.PlatzId from ELBELORLagerplaetze lp with (readuncommitted)  inner join ELBELORLagerorte lo with (readuncommitted) on lo.Mandant = lp.Mandant and lo.Lagerkennung = lp.Lagerkennung where lp.Mandant = @Mandant and lp.IstGesperrt = 0 and lo.Aktiv = -1 and isnull(lo.USER_Standort, 'ohne') = @standort";
			return man.MainDevice.Query<int>(sql, new { Mandant = man.Id, standort }).ToList();
		}

		public static List<int> GetLagerplaetzeByKommissionierzone(Mandant man, string kommissionierzone)
		{
			try
			{
				// A place matches when either its own zone or its warehouse's zone equals the
				// value, with null treated as "". Passing "" therefore finds places that have no
				// zone on one of the two levels. Unlike GetKommissionierzone, no level takes
				// precedence here.
				string sql = "select distinct lp.PlatzId from ELBELORLagerplaetze lp with (readuncommitted)  inner join ELBELORLagerorte lo with (readuncommitted) on lo.Mandant = lp.Mandant and lo.Lagerkennung = lp.Lagerkennung where lp.Mandant = @Mandant and lp.IstGesperrt = 0 and lo.Aktiv = -1 and (isnull(lo.USER_Kommissionierzone, '') = @kommissionierzone or isnull(lp.USER_Kommissionierzone, '') = @kommissionierzone)";
				return man.MainDevice.Query<int>(sql, new { Mandant = man.Id, kommissionierzone }).ToList();
			}
			catch (Exception ex)
			{
				TraceLog.LogVerbose("Feld USER_Kommissionierzone (Tabelle ELBELORLagerorte/ELBELORLagerplaetze): " + ex.Message);
			}

			return new List<int>();
		}

		public static List<int> GetLagerplaetzeByLagerkennung(Mandant man, string lagerkennung)
		{
			// Filters only on unlocked places and does not check whether the warehouse is active.
			string sql = "select distinct lp.PlatzId from ELBELORLagerplaetze lp with (readuncommitted) where lp.Mandant = @Mandant and lp.IstGesperrt = 0 and lp.Lagerkennung = @lagerkennung";
			return man.MainDevice.Query<int>(sql, new { Mandant = man.Id, lagerkennung }).ToList();
		}

		public static List<string> GetLagerkennungen(Mandant man, string lagerkennungVon, string lagerkennungBis, string kurzbezeichnungVon, string kurzbezeichnungBis)
		{
			// The same parameter object serves both list methods. Bounds left empty by
			// GetLagerSqlQuery are simply not referenced in the SQL.
			string sql = GetLagerSqlQuery("Lagerkennung", lagerkennungVon, lagerkennungBis, kurzbezeichnungVon, kurzbezeichnungBis);

			return man.MainDevice.QueryString(sql, new { Mandant = man.Id, lagerkennungVon, lagerkennungBis, kurzbezeichnungVon, kurzbezeichnungBis }).ToList();
		}

		public static List<int> GetLagerplaetze(Mandant man, string lagerkennungVon, string lagerkennungBis, string kurzbezeichnungVon, string kurzbezeichnungBis)
		{
			string sql = GetLagerSqlQuery("PlatzId", lagerkennungVon, lagerkennungBis, kurzbezeichnungVon, kurzbezeichnungBis);

			return man.MainDevice.Query<int>(sql, new { Mandant = man.Id, lagerkennungVon, lagerkennungBis, kurzbezeichnungVon, kurzbezeichnungBis }).ToList();
		}

		public static bool IstProduktionslager(Mandant man, int lagerplatzId)
		{
			// Ids of 0 or below give false without touching the database.
			if (lagerplatzId <= 0) return false;

			// When the column is missing, the answer is false.
			if (!man.MainDevice.RealConnection().ColumnExists(man.MainDevice.RealTransaction(), "ELBELORLagerorte", "USER_IstProduktionslager")) return false;

			string lagerkennung = LagerplatzToLagerkennung(man, lagerplatzId);

			string sql = "select isnull(USER_IstProduktionslager, 0) as USER_IstProduktionslager from ELBELORLagerorte with (readuncommitted) where Mandant = @Mandant and Lagerkennung = @lagerkennung";
			// An unknown place or a null flag gives false.
			return man.MainDevice.QueryFirstOrDefault<bool>(sql, new { Mandant = man.Id, lagerkennung });
		}

		public static bool IstSperrlager(Mandant man, int lagerplatzId)
		{
			if (lagerplatzId <= 0) return false;

			string lagerkennung = LagerplatzToLagerkennung(man, lagerplatzId);

			// The chain is the same as in IstProduktionslager, but without a column check, because
			// IstSperrlager is read directly.
			string sql = "select isnull(IstSperrlager, 0) as IstSperrlager from ELBELORLagerorte with (readuncommitted) where Mandant = @Mandant and Lagerkennung = @lagerkennung";
			return man.MainDevice.QueryFirstOrDefault<bool>(sql, new { Mandant = man.Id, lagerkennung });
		}

		/// <summary>
		/// Builds the filter SQL for GetLagerkennungen and GetLagerplaetze. Lagerkennung bounds are
		/// passed as parameters and compared as strings. Kurzbezeichnung bounds are turned into a
		/// numeric key and written into the text as integers.
		/// </summary>
		private static string GetLagerSqlQuery(string column, string lagerkennungVon, string lagerkennungBis, string kurzbezeichnungVon, string kurzbezeichnungBis)
		{
			string dim = string.Empty;

			int kurzbezeichnungVonInt;
			int kurzbezeichnungBisInt;
			{
				int dim1Int;
				int dim2Int;
				int dim3Int;

				// The column name is concatenated into the SQL text. Callers pass only
				// "Lagerkennung" or "PlatzId".
				string sql = "select distinct lp." + column + " from ELBELORLagerplaetze lp with (readuncommitted) where lp.Mandant = @Mandant and lp.IstGesperrt = 0";

				// Empty or whitespace bounds add no condition, so with no bounds at all every
				// unlocked place of the client is returned.
				if (!string.IsNullOrWhiteSpace(lagerkennungVon)) sql += " and lp.Lagerkennung >= @lagerkennungVon";
				if (!string.IsNullOrWhiteSpace(lagerkennungBis)) sql += " and lp.Lagerkennung <= @lagerkennungBis";

				if (string.IsNullOrWhiteSpace(kurzbezeichnungVon)) kurzbezeichnungVonInt = 0;
				else
				{
					dim1Int = ConversionHelper.ToInt32(Expression.Parse(kurzbezeichnungVon, 2));
					dim2Int = ConversionHelper.ToInt32(Expression.Parse(kurzbezeichnungVon, 3));
					dim3Int = ConversionHelper.ToInt32(Expression.Parse(kurzbezeichnungVon, 4));
					// Builds the key from fields 2 to 4 of the short name, so dimensions 5, 12 and
					// 3 give 5*1000000 + 12*1000 + 3 = 5012003. The key keeps the dimension order
					// only while Dimension2 and Dimension3 stay below 1000.
					kurzbezeichnungVonInt = (dim1Int * 1000000) + (dim2Int * 1000) + dim3Int;
				}

				if (string.IsNullOrWhiteSpace(kurzbezeichnungBis)) kurzbezeichnungBisInt = 0;
				else
				{
					dim1Int = ConversionHelper.ToInt32(Expression.Parse(kurzbezeichnungBis, 2));
					dim2Int = ConversionHelper.ToInt32(Expression.Parse(kurzbezeichnungBis, 3));
					dim3Int = ConversionHelper.ToInt32(Expression.Parse(kurzbezeichnungBis, 4));
					kurzbezeichnungBisInt = (dim1Int * 1000000) + (dim2Int * 1000) + dim3Int;
				}

				// Empty, null or whitespace counts as no bound here, as in the checks above; the
				// dimension expression is only needed once at least one bound is set.
				if (string.IsNullOrWhiteSpace(kurzbezeichnungVon) & string.IsNullOrWhiteSpace(kurzbezeichnungBis)) sql = sql ?? "";
				else dim = string.Format(CultureInfo.InvariantCulture, "((lp.Dimension1 * 1000000) + (lp.Dimension2 * 1000) + lp.Dimension3)");
				// Picks one of three filters: only an upper bound, only a lower bound, or both.
				// With neither bound, no dimension filter is added.
				if (string.IsNullOrWhiteSpace(kurzbezeichnungVon) && !string.IsNullOrWhiteSpace(kurzbezeichnungBis))
				{
					// For example, with only the upper bound 5012003 the SQL gains " and
					// (((lp.Dimension1 * 1000000) + (lp.Dimension2 * 1000) + lp.Dimension3) <=
					// 5012003)". The invariant culture keeps the number free of group separators.
					sql += string.Format(CultureInfo.InvariantCulture, " and ({0} <= {1})", dim, kurzbezeichnungBisInt);
				}
				else if (!string.IsNullOrWhiteSpace(kurzbezeichnungVon) && string.IsNullOrWhiteSpace(kurzbezeichnungBis))
				{
					sql += string.Format(CultureInfo.InvariantCulture, " and ({0} >= {1})", dim, kurzbezeichnungVonInt);
				}
				else if (!string.IsNullOrWhiteSpace(kurzbezeichnungVon) && !string.IsNullOrWhiteSpace(kurzbezeichnungBis))
				{
					// Both bounds are inclusive. If the lower key exceeds the upper one, no place
					// matches.
					sql += string.Format(CultureInfo.InvariantCulture, " and ({0} >= {1} AND {0} <= {2})", dim, kurzbezeichnungVonInt, kurzbezeichnungBisInt);
				}

				return sql;
			}
		}
	}
}
