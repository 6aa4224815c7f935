using System;
using System.Collections.Generic;
using System.Text;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
	public static class VorgangData
	{
		#region GetVorgangDetails

		/// <summary>
		/// Ermittelt die Details zu einem Vorgang.
		/// </summary>
		/// <param name="man">Mandant</param>
		/// <param name="vorPosId">Id der Vorgangsposition</param>
		/// <returns>Instanz der Klasse VorgangDetailsItem; enthält den Status des Vorgang (Bestellt/Storno, Geliefert/Storno) sowie die Wirkungen der Status (+-).</returns>
		public static VorgangDetailsItem GetVorgangDetails(Mandant man, int vorPosId)
		{
			StringBuilder sb = new StringBuilder();
			sb.Append("select ba.GGBestellt, ba.GGBestelltWirkung, ba.GGGeliefert, ba.GGGeliefertWirkung, bp.MengeBasis");
			sb.Append(" from KHKVKBelegePositionen bp with (readuncommitted)");
			// The join to the document types goes by type code only, without the client.
			sb.Append(" inner join KHKVKBelege b");
			sb.Append(" on b.Mandant = bp.Mandant");
			sb.Append(" and b.BelID = bp.BelID");
			sb.Append(" inner join KHKVKBelegarten ba");
			sb.Append(" on b.Belegkennzeichen = ba.Kennzeichen");
			sb.Append(" where b.Mandant = @mandant And bp.VorPosID = @vorposId");

			IGenericCommand cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString(), true);
			cmd.AppendInParameter("mandant", typeof(Int16), man.Id);
			cmd.AppendInParameter("vorposId", typeof(Int32), vorPosId);

			VorgangDetailsItem detail = new VorgangDetailsItem();
			using (IGenericReader r = cmd.ExecuteReader())
			{
				// All sales documents of the process position are summed. One row can add to both
				// the ordered and the delivered totals when its document type sets both flags. For
				// example, an order of 10 with effect +1 and a cancellation of 4 with effect -1
				// give Bestellt 10 and BestelltStorno 4.
				while (r.Read())
				{
					//Setzen der Details zu einem Vorgang für den Bestellstatus des Vorgangs abhängig von der Wirkung.
					if (ConversionHelper.ToBoolean(r["GGBestellt"]))
					{
						// An effect of 0 adds to neither total, so that document type has no
						// influence on the result.
						if (ConversionHelper.ToInt32(r["GGBestelltWirkung"]) > 0)
							detail.Bestellt += ConversionHelper.ToDecimal(r["MengeBasis"]);
						else if (ConversionHelper.ToInt32(r["GGBestelltWirkung"]) < 0)
							detail.BestelltStorno += ConversionHelper.ToDecimal(r["MengeBasis"]);
					}
					//Setzen der Details zu einem Vorgang für den Lieferstatus des Vorgangs abhängig von der Wirkung.
					if (ConversionHelper.ToBoolean(r["GGGeliefert"]))
					{
						if (ConversionHelper.ToInt32(r["GGGeliefertWirkung"]) > 0)
							detail.Geliefert += ConversionHelper.ToDecimal(r["MengeBasis"]);
						else if (ConversionHelper.ToInt32(r["GGGeliefertWirkung"]) < 0)
							detail.GeliefertStorno += ConversionHelper.ToDecimal(r["MengeBasis"]);
					}
				}
			}
			return detail;
		}

		#endregion

		/// <summary>
		/// Gibt die Bestandseinträge der Disposition (Typ 0) der angegebenen Artikel zurück,
		/// deren Liefertermin auf das angegebene Datum fällt.
		/// </summary>
		/// <param name="mandant">Mandantenklasse.</param>
		/// <param name="artikelnummern">Artikelnummern, deren Bestandseinträge abgefragt werden sollen.</param>
		/// <param name="defaultDate">Liefertermin, nach dem gefiltert wird.</param>
		/// <returns>Liste der Bestandseinträge mit Lieferdatum.</returns>
		public static IEnumerable<VerfuegbarkeitBestandItem> GetArtikelVorgangDefaultLiefertermin(Mandant mandant, string[] artikelnummern, DateTime defaultDate)
		{
			// Distinct collapses several disposition entries of one article and variant on the
			// same date into a single row.
			string sql = "select Distinct Mandant, Artikelnummer, AuspraegungID, Liefertermin as Lieferdatum " +
				"from ELBELORDispoArtikel " +
				"where Mandant = @Mandant and Type = 0 and Artikelnummer in @artikelnummern and Liefertermin = @DefaultDate";

			// The array is expanded into the IN list by the query call. An empty array therefore
			// yields no rows. Only the date part is compared, so a defaultDate of 14:30 still
			// matches entries dated that day at midnight.
			return mandant.MainDevice.Query<VerfuegbarkeitBestandItem>(sql, new { Mandant = mandant.Id, artikelnummern, DefaultDate = defaultDate.Date });
		}
	}
}
