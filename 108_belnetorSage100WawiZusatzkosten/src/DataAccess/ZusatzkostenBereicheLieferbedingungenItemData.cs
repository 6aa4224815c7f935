/*
 * Data access for abaZusatzkostenBereicheLieferbedingungen rows, addressed by their identity
 * column ID. The statements are built once into static fields and reused by Get, Insert, Update
 * and Delete. Save routes to Insert or Update depending on whether the item already has an ID, and
 * writes reset Dirty.
 */
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;


namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
	public static class ZusatzkostenBereicheLieferbedingungenItemData
	{
		private const string Table = "abaZusatzkostenBereicheLieferbedingungen";
		private const string Clause = "ID = @ID";

		private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenBereicheLieferbedingungenItem(), Table, null, "ID");
		private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenBereicheLieferbedingungenItem(), Table, Clause);
		private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenBereicheLieferbedingungenItem(), Table, Clause, "ID");
        private static readonly string DeleteStatement = "DELETE FROM " + Table + " WHERE ID = @ID";


        public static ZusatzkostenBereicheLieferbedingungenItem Get(Mandant man, int id)
		{
			var parameters = new
			{
				ID = id
			};

			ZusatzkostenBereicheLieferbedingungenItem item = man.MainDevice.QueryFirstOrDefault<ZusatzkostenBereicheLieferbedingungenItem>(SelectStatement, parameters);
			return item;
		}


		public static void Insert(Mandant man, ZusatzkostenBereicheLieferbedingungenItem item)
		{
			// Running SCOPE_IDENTITY() in the same batch returns the ID generated by this insert,
			// which is written back to item.Id for later updates and deletes.
			item.Id = man.MainDevice.ExecuteScalar<int>(InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
			item.Dirty = false;
		}

		public static void Delete(Mandant man, ZusatzkostenBereicheLieferbedingungenItem item)
		{
			Delete(man, item.Id);
		}

		public static void Delete(Mandant man, int id)
		{
			var parameters = new
			{
				ID = id
			};

			man.MainDevice.Execute(DeleteStatement, parameters);
		}

		public static void Update(Mandant man, ZusatzkostenBereicheLieferbedingungenItem item)
		{
			// The item supplies both the new column values and the ID used in the WHERE clause.
			man.MainDevice.Execute(UpdateStatement, item);
			item.Dirty = false;
		}


		public static void Save(Mandant man, ZusatzkostenBereicheLieferbedingungenItem item)
		{
			// Items with Id 0 are new and get inserted. Any other value is treated as an existing
			// row.
			if (item.Id == 0)
				Insert(man, item);
			else
				Update(man, item);
		}

	}
}
