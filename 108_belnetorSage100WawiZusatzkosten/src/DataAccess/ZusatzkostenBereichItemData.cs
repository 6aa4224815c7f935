/*
 * Stores and reads ZusatzkostenBereichItem records in the table abaZusatzkostenBereiche through
 * the Mandant's MainDevice, using SQL strings built once from a blank item. Get, Insert, Update
 * and Delete each run a single statement keyed on ID. Save picks Insert when Id is 0 and Update
 * otherwise, and both of those clear the item's Dirty flag after the statement runs.
 */
using Renlarex.OfficeLine.Engine;

using belnetor.Sage100.Integration.Data;

using belnetor.Sage100.Wawi.Zusatzkosten.Entities;

using belnetor.Shared.Data;


namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;

public static class ZusatzkostenBereichItemData
{
	/// <summary>
	/// Table and Clause are constants, so their values are already set when these static readonly
	/// fields are initialized, whatever order the fields appear in.
	/// </summary>
	private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new ZusatzkostenBereichItem(), Table, null, "ID");

	private static readonly string SelectStatement = SqlBuilder.GetSqlSelectString(new ZusatzkostenBereichItem(), Table, Clause);

	private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new ZusatzkostenBereichItem(), Table, Clause, "ID");

	private static readonly string DeleteStatement = $"DELETE FROM {Table} WHERE {Clause}";

	private const string Table = "abaZusatzkostenBereiche";

	private const string Clause = "ID = @ID";


	public static ZusatzkostenBereichItem Get(Mandant man, int id)
	{
		return man.MainDevice.QueryFirstOrDefault<ZusatzkostenBereichItem>(SelectStatement, new { ID = id });
	}

	public static void Insert(Mandant man, ZusatzkostenBereichItem item)
	{
		// SCOPE_IDENTITY returns the identity created by this insert; writing it into item.Id
		// makes a later Save take the Update branch.
		item.Id = man.MainDevice.ExecuteScalar<int>($"{InsertStatement}; SELECT SCOPE_IDENTITY();", item);
		item.Dirty = false;
	}

	public static void Delete(Mandant man, ZusatzkostenBereichItem item)
	{
		Delete(man, item.Id);
	}

	public static void Delete(Mandant man, int id)
	{
		man.MainDevice.Execute(DeleteStatement, new { ID = id });
	}

	public static void Update(Mandant man, ZusatzkostenBereichItem item)
	{
		man.MainDevice.Execute(UpdateStatement, item);
		item.Dirty = false;
	}

	public static void Save(Mandant man, ZusatzkostenBereichItem item)
	{
		if (item.Id == 0)
			Insert(man, item);
		else
			Update(man, item);
	}
}
