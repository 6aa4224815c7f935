/*
 * Reads a creditor's provision open items (OPs) together with their non-cancelled posting rows
 * through one LEFT JOIN query, and turns the flat rows into item objects. A boolean flag switches
 * the read queries between the regular tables and their t-prefixed counterparts used during
 * posting entry. The same flag decides whether the T-item subclasses are created and their extra
 * fields filled. ReadKreditorRueckstellungenOpMitBuchungen splits the joined rows into one head
 * item per OP plus one posting item per row, which relies on the query's ORDER BY zkR.ID. Further
 * methods write a collection ID into two posting-entry user fields and count posting rows per
 * FibuTan.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using Dapper;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Zusatzkosten.DataAccess
{
	/// <summary>
	/// Dataklasse für den Zugriff auf Kostendetails/Buchungen bei Rückstellungen.
	/// </summary>
	public static class BuchungsManagerData
	{

		#region " Rückstellungen : OP-Abrufe "

		/// <summary>
		/// Builds the SQL text step by step from the flags. It returns one row per OP and active
		/// posting, so an OP with three postings yields three rows that share the zkR columns, and
		/// an OP without postings yields one row whose posting columns are null.
		/// </summary>
		public static IList<ZusatzkostenRueckstellungenDataItem> GetKreditorRueckstellungenOpMitBuchungenList(Mandant man, short mandantId, string kreditor, int opId, bool auchAusgebuchte, bool istBuchungserfassung, int buchungserfassungTan, int zusatzkostenErfassungId)
		{

			// Table names are spliced into the SQL text rather than bound as parameters, so only
			// these fixed literals may be used here.
			string zuskoTbl = "abaZusatzkostenRueckstellungen";
			if (istBuchungserfassung) zuskoTbl = "tAbaZusatzkostenRueckstellungen";
			string zuskoBuTbl = "abaZusatzkostenRueckstellungsBuchungen";
			if (istBuchungserfassung) zuskoBuTbl = "tAbaZusatzkostenRueckstellungsBuchungen";

			// The posting ID is aliased to zkRB_ID so it does not clash with the ID column coming
			// from zkR.*.
			string sql = "SELECT zkR.* , zkRB.ID AS zkRB_ID";
			// This column is selected only in posting-entry mode; in regular mode the mapped
			// property keeps its default.
			if (istBuchungserfassung) sql += " , zkRB.RueckstellungsBuchungsID";
			sql += " , zkRB.RueckstellungsOpID , zkRB.Konto, zkRB.Gegenkonto, zkRB.FibuTan , zkRB.ReferenzID, zkRB.IstRueckstellung, zkRB.IstAufloesung, zkRB.IstStorniert, zkRB.IstOpAusbuchung" +
				" , zkRB.Buchungsbetrag, zkRB.Buchungsdatum, zkRB.Buchungstext, zkRB.Buchungsmemo" +
				" , zkRB.Belegtyp, zkRB.BelID, zkRB.Belegnummer, zkRB.Belegmatchcode, zkRB.BelegA0Empfaenger" +
				$" FROM {zuskoTbl}  zkR  WITH (ReadUncommitted)" +
				$" LEFT JOIN {zuskoBuTbl}  zkRB  WITH (ReadUncommitted)";
			// This is a LEFT JOIN, and the filter on zkRB.IstStorniert is part of the ON clause,
			// so items without an active posting row are still returned.
			sql += "    ON zkRB.RueckstellungsOpID = zkR.ID AND zkRB.IstStorniert = 0";

			sql += " WHERE zkR.Mandant = @Mandant AND zkR.Kreditor = @Kreditor";
			// Unless auchAusgebuchte is set, OPs flagged as booked out are excluded.
			if (!auchAusgebuchte) sql += " AND zkR.IstAusgebucht = 0";
			// An opId of 0 or less means no OP filter, so all OPs of the creditor are returned;
			// ReadKreditorRueckstellungenOpMitBuchungen passes default (0) for exactly that.
			if (opId > 0) sql += " AND zkR.ID = @OpID";

			if (istBuchungserfassung)
			{
				// A zero collection ID or TAN skips its filter; each filter that is applied
				// restricts both the OP table and the posting table.
				if (zusatzkostenErfassungId != 0)
				{
					sql += " AND zkR.ZusatzkostenErfassungID = @ZusatzkostenErfassungID";
					sql += " AND zkRB.ZusatzkostenErfassungID = @ZusatzkostenErfassungID";
				}

				if (buchungserfassungTan != 0)
				{
					sql += " AND zkR.BuchungserfassungTan = @BuchungserfassungTan";
					sql += " AND zkRB.BuchungserfassungTan = @BuchungserfassungTan";
				}
			}

			// Ordering by OP ID keeps all rows of one OP together, which the grouping loop in
			// ReadKreditorRueckstellungenOpMitBuchungen depends on; within an OP, rows follow
			// FibuTan.
			sql += " ORDER BY zkR.ID, zkRB.FibuTan";

			var parameters = new { Mandant = mandantId, Kreditor = kreditor, OpID = opId, ZusatzkostenErfassungID = zusatzkostenErfassungId, BuchungserfassungTan = buchungserfassungTan };

			return GenericDeviceDapper.Query<ZusatzkostenRueckstellungenDataItem>(man.MainDevice, sql, parameters, buffered: true).ToList();
		}

		/// <summary>
		/// Fills the two caller-supplied lists in place: zkRueckstellungenOp gets one head item per
		/// distinct OP ID and zkRueckstellungen gets one posting item per joined row. Nothing is
		/// cleared first, so new items are appended after existing ones. Exceptions are logged and
		/// rethrown.
		/// </summary>
		public static void ReadKreditorRueckstellungenOpMitBuchungen(Mandant man, string kreditor, IList<ZusatzkostenRueckstellungenItem> zkRueckstellungenOp, IList<ZusatzkostenRueckstellungsBuchungenItem> zkRueckstellungen, bool auchAusgebuchte, bool istBuchungserfassung, int buchungserfassungTan, int zusatzkostenErfassungId)
		{
			try
			{
				var dataItems = GetKreditorRueckstellungenOpMitBuchungenList(man, man.Id, kreditor, default, auchAusgebuchte, istBuchungserfassung, buchungserfassungTan, zusatzkostenErfassungId);
				if (!dataItems.Any())
				{
					return;
				}
				// Holds the ID of the last OP added, so consecutive rows with the same ID add only
				// one head item; for example, rows with IDs 5, 5, 7 give heads 5 and 7 and three
				// posting items.
				var opId = default(int);
				foreach (var dataItem in dataItems)
				{
					// Achtung: es können mehrere Datensätze zur selben OP-Nummer vorhanden sein, weil es mehrere Buchungen zu einem OP geben kann.
					// Deshalb hier einen Datensatz überspringen, wenn es der zweite, dritte, ... Datensatz zur selben OP-Nr. ist.
					// Hierzu wird die OP-Nr merkt und ausgelesen
					if (dataItem.Id != opId)
					{
						ZusatzkostenRueckstellungenItem item;
						// In posting-entry mode the T subclass must be created, otherwise the cast
						// below would fail.
						if (istBuchungserfassung) item = new TZusatzkostenRueckstellungenItem(); else item = new ZusatzkostenRueckstellungenItem();
						item.SetId(dataItem.Id);
						item.Mandant = dataItem.Mandant;
						if (istBuchungserfassung)
						{
							var tItem = (TZusatzkostenRueckstellungenItem)item;
							tItem.RueckstellungsId = dataItem.RueckstellungsId;
							tItem.ConnId = dataItem.ConnId;
							tItem.ZusatzkostenErfassungId = dataItem.ZusatzkostenErfassungId;
							tItem.BuchungserfassungTan = dataItem.BuchungserfassungTan;
						}
						item.Kreditor = dataItem.Kreditor;
						item.RueckstellungsOp = dataItem.RueckstellungsOp;
						item.SRueckstellungsbetrag = dataItem.SRueckstellungsbetrag;
						item.SAufloesungsbetrag = dataItem.SAufloesungsbetrag;
						item.IstAusgebucht = dataItem.IstAusgebucht;
						// IstAusgebuchtLoad keeps the loaded value beside the editable one, and
						// Dirty is reset after all assignments so the freshly loaded item starts
						// as unchanged.
						item.IstAusgebuchtLoad = item.IstAusgebucht;
						item.SetAenderungsdatum(dataItem.Aenderungsdatum);
						item.Dirty = false;
						zkRueckstellungenOp.Add(item);
						opId = dataItem.Id;
					}
					//Items auslesen
					ZusatzkostenRueckstellungsBuchungenItem zkRueckItem;
					// Every row also yields a posting item, including the first row of each OP;
					// for an OP without postings, ReadRueckstellungsBuchung gives this item the
					// OP's ID.
					if (istBuchungserfassung) zkRueckItem = new TZusatzkostenRueckstellungsBuchungenItem(); else zkRueckItem = new ZusatzkostenRueckstellungsBuchungenItem();
					ReadRueckstellungsBuchung(zkRueckItem, dataItem, istBuchungserfassung);
					zkRueckstellungen.Add(zkRueckItem);
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Liest die OP-Buchungen zusammen mit der Mutterdaten 
		/// und mit seinem offenen Betrag.
		/// </summary>
		/// <param name="bm"></param>
		/// <param name="opId"></param>
		/// <param name="auchAusgebuchte"></param>
		/// <returns></returns>
		public static IList<ZusatzkostenRueckstellungsBuchungenItem> ReadKreditorRueckstellungen(BuchungsManager bm, int opId, bool auchAusgebuchte)
		{
			// Builds only posting items, one per row, always from the regular tables with no TAN
			// or collection filter; an empty list is returned when nothing matches.
			IList<ZusatzkostenRueckstellungsBuchungenItem> zkRueckstellungen = new List<ZusatzkostenRueckstellungsBuchungenItem>();
			try
			{
				var man = bm.Mandant;
				// The creditor is taken from the credit-side account number of the manager's
				// current booking.
				string kreditor = bm.Buchung.KontoHaben.Kontonummer;
				var dataItems = GetKreditorRueckstellungenOpMitBuchungenList(man, man.Id, kreditor, opId, auchAusgebuchte, false, 0, 0);

				if (dataItems.Any())
				{
					foreach (var dataItem in dataItems)
					{
						var item = new ZusatzkostenRueckstellungsBuchungenItem();
						ReadRueckstellungsBuchung(item, dataItem, false);
						zkRueckstellungen.Add(item);
					}
				}
				return zkRueckstellungen;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Liest die Daten ein in ein Entity ein.
		/// </summary>
		/// <param name="item"></param>
		/// <param name="dataItem"></param>
		private static void ReadRueckstellungsBuchung(ZusatzkostenRueckstellungsBuchungenItem item, ZusatzkostenRueckstellungenDataItem dataItem, bool istBuchungserfassung)
		{
			// When the row carries no posting ID (0 or less, as for an OP without active
			// postings), the item takes the OP's ID instead; for example, OP 12 with no postings
			// yields a posting item with ID 12.
			if (dataItem.ZkRbId > 0)
			{
				item.SetId(dataItem.ZkRbId);
			}
			else
			{
				item.SetId(dataItem.Id);
			}
			item.Mandant = dataItem.Mandant;
			if (istBuchungserfassung)
			{
				var tItem = (TZusatzkostenRueckstellungsBuchungenItem)item;
				tItem.RueckstellungsBuchungsId = dataItem.RueckstellungsBuchungsId;
				tItem.ConnId = dataItem.ConnId;
				tItem.ZusatzkostenErfassungId = dataItem.ZusatzkostenErfassungId;
				tItem.BuchungserfassungTan = dataItem.BuchungserfassungTan;
			}
			item.Kreditor = dataItem.Kreditor;
			item.RueckstellungsOpId = dataItem.RueckstellungsOpId;
			item.Konto = dataItem.Konto;
			item.Gegenkonto = dataItem.Gegenkonto;
			item.FibuTan = dataItem.FibuTan;
			item.ReferenzId = dataItem.ReferenzId;
			item.IstRueckstellung = dataItem.IstRueckstellung;
			item.IstAufloesung = dataItem.IstAufloesung;
			item.IstStorniert = dataItem.IstStorniert;
			item.IstOpAusbuchung = dataItem.IstOpAusbuchung;
			item.Buchungsbetrag = dataItem.Buchungsbetrag;
			// BuchungsbetragLoad keeps the amount as loaded, next to the editable Buchungsbetrag.
			item.BuchungsbetragLoad = item.Buchungsbetrag;
			item.Buchungsdatum = dataItem.Buchungsdatum;
			item.Buchungstext = dataItem.Buchungstext;
			item.Buchungsmemo = dataItem.Buchungsmemo;
			item.Belegtyp = dataItem.Belegtyp;
			item.BelId = dataItem.BelId;
			item.Belegnummer = dataItem.Belegnummer;
			item.Belegmatchcode = dataItem.Belegmatchcode;
			item.BelegA0Empfaenger = dataItem.BelegA0Empfaenger;

			// Reset last so that the item starts as unchanged after all the property assignments.
			item.Dirty = false;
		}

		#endregion

		#region " Buchungserfassung Nachtrag und Nachbuchung Zusatzkosten-Rückstellungen aktualisieren "

		/// <summary>
		/// Benutzerfeld-Zusatzkosten-ErfassungID in der ELBELORBuchungserfassung und ELBELORBuchungserfassungBG aktualisieren anhand der eindeutigen Kombination der Tan
		/// </summary>
		/// <param name="man"></param>
		/// <param name="tan"></param>
		/// <param name="buchungsErfassungsId"></param>
		public static void UpdateBuchungserfassungBenutzerfeldZusatzkostenErfassungId(Mandant man, int tan, int buchungsErfassungsId)
		{
			try
			{
				// Both UPDATEs share this Mandant/Tan filter and run as one batch in a single
				// Execute call; unlike the read queries, no t-table switch applies here.
				var sqlWhereClause = "Mandant = @Mandant AND Tan = @Tan";

				// Every row of the mandant with this TAN receives the ID; a TAN without rows
				// simply updates nothing.
				string sql = " UPDATE ELBELORBuchungserfassung SET USER_ZusatzkostenErfassungID = @BuchungsErfassungsId WHERE " + sqlWhereClause;
				sql += "; " + Environment.NewLine;
				sql += " UPDATE ELBELORBuchungserfassungBG SET USER_ZusatzkostenErfassungID = @BuchungsErfassungsId WHERE " + sqlWhereClause;
				sql += @";";

				var parameters = new { Mandant = man.Id, Tan = tan, BuchungsErfassungsId = buchungsErfassungsId };

				GenericDeviceDapper.Execute(man.MainDevice, sql, parameters);
				return;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		#endregion

		#region " Existenz-Anzahl-Abfragen "

		/// <summary>
		/// Gibt die Anzahl der Rueckstellungsbuchungen anhand der TAN und Mandant
		/// </summary>
		/// <param name="man"></param>
		/// <param name="tan"></param>
		/// <returns></returns>
		public static int GetAnzahlRueckstellungsbuchungen(Mandant man, int tan, bool istBuchungserfassung)
		{
			// Posting rows are counted by FibuTan alone, including cancelled ones, since
			// IstStorniert is not filtered; the t-table is used in posting-entry mode.
			string zuskoBuTbl = "abaZusatzkostenRueckstellungsBuchungen";
			if (istBuchungserfassung) zuskoBuTbl = "tAbaZusatzkostenRueckstellungsBuchungen";

			string sql = "SELECT COUNT(*) AS Anzahl FROM " + zuskoBuTbl + "  WITH (ReadUncommitted)";
			sql += " WHERE Mandant = @Mandant AND FibuTan = @FibuTan";


			var parameters = new { Mandant = man.Id, FibuTan = tan };

			return GenericDeviceDapper.ExecuteScalar<int>(man.MainDevice, sql, parameters);
		}


		#endregion

	}
}
