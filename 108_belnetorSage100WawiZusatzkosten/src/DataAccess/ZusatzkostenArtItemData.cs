/*
 * Data access for cost types in abaZusatzkostenArten, keyed by mandant plus Kostenart. The insert,
 * select, update and delete statements are built once, when the class's static fields initialize,
 * and reused. Writes pass the item itself as the parameter object and clear its Dirty flag
 * afterwards.
 */
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;

using belnetor.Sage100.Wawi.Zusatzkosten.Entities;


namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
	public static class ZusatzkostenArtItemData
	{
		private const string Table = "abaZusatzkostenArten";
		private const string Clause = "Mandant = @Mandant AND Kostenart = @Kostenart";

		private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenArtItem(), Table);
		private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenArtItem(), Table, Clause);
		private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenArtItem(), Table, Clause);
        private static readonly string UpsertStatement = UpdateStatement + "; IF (@@ROWCOUNT = 0) BEGIN " + InsertStatement + " END";
        private static readonly string DeleteStatement = "DELETE FROM " + Table + " WHERE Mandant = @Mandant AND Kostenart = @Kostenart";


        public static ZusatzkostenArtItem Get(Mandant man, string kostenart)
		{
			string sqlSelect = SelectStatement;
			var parameters = new
			{
				Mandant = man.Id,
				Kostenart = kostenart
			};

			ZusatzkostenArtItem item = man.MainDevice.QueryFirstOrDefault<ZusatzkostenArtItem>(sqlSelect, parameters);
			return item;
		}


		public static void Insert(Mandant man, ZusatzkostenArtItem item)
		{
			man.MainDevice.Execute(InsertStatement, item);
			// Dirty is cleared only after Execute returns, so a failed write leaves the item
			// marked as changed.
			item.Dirty = false;
		}

		public static void Delete(Mandant man, ZusatzkostenArtItem item)
		{
			Delete(man, item.Kostenart);
		}

		public static void Delete(Mandant man, string kostenart)
		{
			var parameters = new
			{
				Mandant = man.Id,
				Kostenart = kostenart
			};

			man.MainDevice.Execute(DeleteStatement, parameters);
		}

		public static void Upsert(Mandant man, ZusatzkostenArtItem item)
		{
			man.MainDevice.Execute(UpsertStatement, item);
			item.Dirty = false;
		}


		/// <summary>
		/// Defaults the assignment type to BelegZuBeleg.
		/// </summary>
		public static ZusatzkostenArtItem GetKostenartByArtikelnummer(Mandant man, string artikelnummer)
		{
			return GetKostenartByArtikelnummer(man, artikelnummer, ZkEnum.ZusatzkostenZuordnungsarten.BelegZuBeleg);
		}

		/// <summary>
		/// Finds the active (Aktiv = -1) cost type linked to an article number and assignment type.
		/// This select is built on every call because its clause differs from the key clause.
		/// </summary>
		public static ZusatzkostenArtItem GetKostenartByArtikelnummer(Mandant man, string artikelnummer, ZkEnum.ZusatzkostenZuordnungsarten zuordnungsart)
		{
			string sqlSelect = SqlBuilder.GetSqlSelectString(new ZusatzkostenArtItem(), Table, "Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND Zuordnungsart = @Zuordnungsart AND Aktiv = -1");
			var parameters = new
			{
				Mandant = man.Id,
				Artikelnummer = artikelnummer,
				Zuordnungsart = (short)zuordnungsart
			};

			ZusatzkostenArtItem item = man.MainDevice.QueryFirstOrDefault<ZusatzkostenArtItem>(sqlSelect, parameters);
			return item;
		}

	}
}
