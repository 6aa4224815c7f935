/*
 * Loads a list definition header from dbo.abaMdeBrowser by id, appends its field rows from
 * abaMdeBrowserFields and computes each field's percentage width. It also reads the rows of the
 * definition's table into dictionaries keyed by the lower-cased field names. It maps an MDE
 * document code (Kennzeichen) to its list id. GetData reads only the columns listed in Fields, so
 * it needs a definition already filled by Get.
 */
using belnetor.Shared;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde
{
	/// <summary>
	/// Listen
	/// </summary>
	public static class ListDefinitionData
	{
		public static ListDefinitionItem Get(IDbConnection conn, int Id)
		{
			// QuerySingleOrDefault yields null when no row has this ID, and the coalesce turns
			// that into an exception naming the id. The readuncommitted hint reads without shared
			// locks, so uncommitted changes can be seen.
			ListDefinitionItem listDefKopf = conn.QuerySingleOrDefault<ListDefinitionItem>("SELECT ID, Caption, [table], Clause FROM dbo.abaMdeBrowser with (readuncommitted) WHERE ID = @id", new { id = Id })
				?? throw new Exception(string.Format("Not found ListEntity with Id {0}", Id));

			// Fields must be filled before CalcProcentWidth, because the widths are shares of the
			// sum over Fields.
			InitItems(conn, listDefKopf);

			listDefKopf.CalcProcentWidth();

			return listDefKopf;
		}

		private static void InitItems(IDbConnection conn, ListDefinitionItem item)
		{
			string strSql = " SELECT * FROM [dbo].[abaMdeBrowserFields] with (readuncommitted) WHERE ID = @id";

			// AddRange appends, so running this twice on one item would list every field twice.
			item.Fields.AddRange(conn.Query<ListDefinitionFieldItem>(strSql.ToString(), new { id = item.ID }, buffered: true));
		}

		public static List<Dictionary<string, object>> GetData(IDbConnection conn, ListDefinitionItem listDef, object prms)
		{
			// Table and Clause are inserted as text. Any values the clause needs must arrive
			// through prms as named parameters.
			string sqlStatement = "SELECT * FROM " + listDef.Table + " ";

			if (!string.IsNullOrEmpty(listDef.Clause)) sqlStatement += "WHERE " + listDef.Clause;

			List<Dictionary<string, object>> results = new List<Dictionary<string, object>>();

			using (var reader = conn.ExecuteReader(sqlStatement, prms))
			{
				while (reader.Read())
				{
					var record = new Dictionary<string, object>();
					// Keys are lower-cased, so field names differing only in case would hit a
					// duplicate key in Add. SQL NULLs stay DBNull.Value rather than null.
					foreach (var column in listDef.Fields.Select(b => b.FieldName))
						record.Add(column.ToLower(), reader[column]);

					results.Add(record);
				}
			}

			return results;
		}

		public static List<Dictionary<string, object>> GetData(IDbConnection conn, ListDefinitionItem listDef)
		{
			return GetData(conn, listDef, null);
		}

		public static int GetListIdForMdeBeleg(IDbConnection conn, string mdeBelegKennzeichen)
		{
			string strSql = "select sollbelegbrowserId from abaMdeBelegarten with (readuncommitted) where Kennzeichen = @kennzeichen";
			int? ID = conn.ExecuteScalar<int?>(strSql, new { kennzeichen = mdeBelegKennzeichen });
			// No matching row and a NULL column both give null from ExecuteScalar, and both map to
			// 0.
			return ID ?? 0;
		}
	}
}
