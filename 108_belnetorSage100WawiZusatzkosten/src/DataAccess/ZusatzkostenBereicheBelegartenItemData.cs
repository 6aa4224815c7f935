/*
 * Data access for abaZusatzkostenBereicheBelegarten rows, addressed by their identity column ID.
 * The statements are built once into static fields. Save decides between insert and update from
 * item.Id, and each write clears Dirty.
 */
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;


namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
	public static class ZusatzkostenBereicheBelegartenItemData
	{
		private const string Table = "abaZusatzkostenBereicheBelegarten";
		private const string Clause = "ID = @ID";

		private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenBereicheBelegartenItem(), Table, null, "ID");
		private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenBereicheBelegartenItem(), Table, Clause);
		private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenBereicheBelegartenItem(), Table, Clause, "ID");
        private static readonly string DeleteStatement = "DELETE FROM " + Table + " WHERE ID = @ID";


        public static ZusatzkostenBereicheBelegartenItem Get(Mandant man, int id)
		{
			var parameters = new
			{
				ID = id
			};

			ZusatzkostenBereicheBelegartenItem item = man.MainDevice.QueryFirstOrDefault<ZusatzkostenBereicheBelegartenItem>(SelectStatement, parameters);
			return item;
		}


		public static void Insert(Mandant man, ZusatzkostenBereicheBelegartenItem item)
		{
			// The statement is batched with SELECT SCOPE_IDENTITY(), so the database-assigned ID
			// comes back in the same round trip and is stored on the item. Later Save calls then
			// update instead of inserting again.
			item.Id = man.MainDevice.ExecuteScalar<int>(InsertStatement + "; SELECT SCOPE_IDENTITY();", item);
			item.Dirty = false;
		}

		public static void Delete(Mandant man, ZusatzkostenBereicheBelegartenItem item)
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

		public static void Update(Mandant man, ZusatzkostenBereicheBelegartenItem item)
		{
			man.MainDevice.Execute(UpdateStatement, item);
			item.Dirty = false;
		}


		public static void Save(Mandant man, ZusatzkostenBereicheBelegartenItem item)
		{
			// An Id of 0 marks an item that has not been inserted yet.
			if (item.Id == 0)
				Insert(man, item);
			else
				Update(man, item);
		}

	}
}
