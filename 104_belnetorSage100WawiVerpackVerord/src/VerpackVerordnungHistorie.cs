/*
 * Stores one history row per client, Erfassungsart, Periode, Artikelnummer, AuspraegungID and
 * Charge, along with three child lists. Save inserts the parent row into
 * abaVerpackVerordnungHistorie and reads back its new identity. It then copies that ID into each
 * substance, account and disposer child and saves each child through its own data class. Delete
 * removes parent rows that match the full key.
 */
using System.Collections.Generic;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung
{
	public class VerpackVerordnungHistorieItem
	{
		public int ID { get; set; }
		public short? Mandant { get; set; }
		public short Erfassungsart { get; set; }
		public int Periode { get; set; }
		public string Artikelnummer { get; set; }
		public int AuspraegungID { get; set; }
		public string Charge { get; set; }
		public decimal MengeBasis { get; set; }
		public decimal GesamtpreisInternEW { get; set; }
		[SqlIgnoreProperty]
		public VerpackVerordnungRecalcItem VerpackVerordnungRecalcItem { get; set; }
		[SqlIgnoreProperty]
		public List<VerpackVerordnungHistorieInhaltsstoffeItem> Inhaltsstoffe { get; private set; } = new List<VerpackVerordnungHistorieInhaltsstoffeItem>();
		[SqlIgnoreProperty]
		public List<VerpackVerordnungHistorieKtoItem> Kontokorrente { get; private set; } = new List<VerpackVerordnungHistorieKtoItem>();
		[SqlIgnoreProperty]
		public List<VerpackVerordnungHistorieEntsorgerItem> Entsorger { get; private set; } = new List<VerpackVerordnungHistorieEntsorgerItem>();
	}

	public static class VerpackVerordnungHistorieData
	{
		public static void Delete(Mandant mandant, int periode, string artikelnummer, int auspraegungId, string charge, short erfassungsart)
		{
			// Wrapping both sides in isnull makes a null Charge match an empty one, so passing
			// null deletes rows whose Charge is NULL or ''.
			var sql = $"delete from abaVerpackVerordnungHistorie where Mandant = @Mandant and Erfassungsart = @erfassungsart and Periode = @periode and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungID and isnull(Charge, '') = isnull(@charge, '')";
			mandant.MainDevice.Execute(sql, new
			                                {
				                                Mandant = mandant.Id,
				                                erfassungsart,
				                                periode,
				                                artikelnummer,
				                                auspraegungID = auspraegungId,
				                                charge
			                                });
		}

		public const string Table = "abaVerpackVerordnungHistorie";

		/// <summary>
		/// ID is left out of the generated insert because the database assigns it.
		/// </summary>
		private const string IgnoreProperties = "ID";

		public static void Save(Mandant mandant, VerpackVerordnungHistorieItem item)
		{
			var sqlCommand = SqlBuilder.GetSqlInsertString<VerpackVerordnungHistorieItem>(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), Table, null, IgnoreProperties, true);

			// SCOPE_IDENTITY returns the identity created by this insert, which ExecuteScalar puts
			// into item.ID.
			sqlCommand += "; select SCOPE_IDENTITY();";

			item.ID = mandant.MainDevice.ExecuteScalar<int>(sqlCommand, item);

			// Children must be saved after the parent, because each child needs the HistorieID
			// that the insert above produced.
			foreach (var inhaltsstoffe in item.Inhaltsstoffe)
			{
				inhaltsstoffe.HistorieID = item.ID;
				VerpackVerordnungHistorieInhaltsstoffeData.Save(mandant, inhaltsstoffe);
			}

			foreach (var kontokorrente in item.Kontokorrente)
			{
				kontokorrente.HistorieID = item.ID;
				VerpackVerordnungHistorieKtoData.Save(mandant, kontokorrente);
			}

			foreach (var entsorger in item.Entsorger)
			{
				entsorger.HistorieID = item.ID;
				VerpackVerordnungHistorieEntsorgerData.Save(mandant, entsorger);
			}
		}
	}
}
