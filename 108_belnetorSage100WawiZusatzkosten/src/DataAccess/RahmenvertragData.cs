/*
 * Reads one framework contract row by ID and mandant with a parameterised SELECT * and maps it to
 * RahmenvertragItem, returning the default (null) when no row matches.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using Dapper;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
	/// <summary>
	/// Data-Klasse für ELBELORRahmenvertrag
	/// </summary>
	public static class RahmenvertragData
	{
		private const string Table = "ELBELORRahmenvertrag";
		/// <summary>
		/// Shared by both statements; ID and mandant are always bound as parameters, never spliced
		/// in.
		/// </summary>
		private const string Clause = "Id = @Id AND Mandant = @Mandant";

		private static readonly string SelectStatement = belnetor.Shared.Data.SqlBuilder.GetSqlSelectString(new RahmenvertragItem(), Table, Clause, null, false);
		private static readonly string SelectStatementAll = "SELECT * FROM " + Table + " WHERE " + Clause;

		/// <summary>
		/// Holt anhand dem Id ein Entity.
		/// </summary>
		/// <param name="man"></param>
		/// <param name="id"></param>
		/// <returns></returns>
		public static RahmenvertragItem Get(Mandant man, int id)
		{
			// The mandant comes from man.Id, so an ID belonging to another mandant is not found.
			return GenericDeviceDapper.QueryFirstOrDefault<RahmenvertragItem>(man.MainDevice, SelectStatementAll, new { Mandant = man.Id, Id = id });
		}
	}

}
