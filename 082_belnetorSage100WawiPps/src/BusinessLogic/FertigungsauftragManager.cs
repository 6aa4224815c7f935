/*
 * Builds production orders in three ways: by merging several source orders into one new order, by
 * setting one quantity and start date on a list of orders, and by assigning a storage place to
 * material positions of one order. Each public method logs any exception through TraceLog and then
 * rethrows it unchanged. The two fields hold the characteristic and variant of the last merge.
 * They are overwritten on every call, so one instance should not run merges concurrently.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Pps;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Pps.BusinessLogic
{
	public class FertigungsauftragManager
	{
		private int auspraegungID = 0;

		private string variante = "";

		public FertigungsauftragManager()
		{
		}

		public void ZusammenfassenFA(Mandant man, string artikelnummer, List<Beleg> faBelegeSource, bool einlastenSofort, bool mitUnterauftraege, bool alteFaBeenden, DateTime sollstarttermin, decimal fertigungmenge)
		{
			try
			{
				// First throws on an empty source list; the exception is logged and rethrown. Only
				// the first order's characteristic and variant are used for the new order.
				auspraegungID = faBelegeSource.First().AuspraegungsHandle;
				variante = faBelegeSource.First().Variante;
				Beleg beleg = FertigungsAuftragProvider.Create(man, artikelnummer, auspraegungID, variante, mitUnterauftraege);
				foreach (Beleg item in faBelegeSource)
				{
					foreach (BelegVerursacher item2 in item.VerursacherCollection)
					{
						beleg.VerursacherCollection.Add(item2);
					}
					// Source orders are ended one by one inside the loop. If ending one fails, the
					// earlier ones stay ended while the new order is never saved.
					if (alteFaBeenden && !item.BelegBeenden(item.BelegHandle, man))
					{
						throw new OfficeLineException(25020, item.Errors.GetDescriptionSummary());
					}
				}
				beleg.SollStarttermin = sollstarttermin;
				beleg.Fertigungsmenge = fertigungmenge;
				beleg.Sollmenge = fertigungmenge;
				// Scheduling and recalculation happen after quantity and start date are set, and
				// before Save, so the saved order carries the computed dates.
				beleg.Terminieren();
				beleg.Recalc(mitUnterauftraege);
				beleg.Save();
				if (einlastenSofort)
					beleg.Einlasten(mitUnterauftraege);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Every order in the list gets the same quantity and start date, and its scheduling is
		/// undone before it is recalculated and, with faSofortEinlasten, booked again.
		/// </summary>
		public void SplittenFa(Mandant man, decimal MengeTeilen, decimal MengeJeAuftrag, List<Beleg> faBelegeSource, bool faSofortEinlasten, DateTime sollStarttermin, decimal fertigungsmenge, bool mitUnterbaugruppen)
		{
			try
			{
				foreach (Beleg item in faBelegeSource)
				{
					item.Fertigungsmenge = fertigungsmenge;
					item.SollStarttermin = sollStarttermin;
					item.SollEndtermin = sollStarttermin;
					// Booking is undone before recalculation. Without that step, the old booking
					// would stay in place next to the new figures.
					item.EinlastenUndo();
					item.Recalc(mitUnterbaugruppen);
					item.Terminieren();
					// A failed booking throws before Save, so that order stays unsaved, while
					// orders earlier in the list are already saved.
					if (faSofortEinlasten && !item.Einlasten(mitUnterbaugruppen))
					{
						throw new OfficeLineException(25020, item.Errors.GetDescriptionSummary());
					}
					if (!item.Save(mitUnterbaugruppen, true))
					{
						throw new OfficeLineException(25020, item.Errors.GetDescriptionSummary());
					}
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		public void ExecuteProduktionslagerFestlegen(Mandant man, int belID, int lagerplatz)
		{
			try
			{
				bool flag = false;
				Beleg beleg = new Beleg(man);
				beleg.Load(belID);
				if (beleg == null)
				{
					return;
				}
				foreach (BelegPosition item in beleg.Positionen)
				{
					// Only positions of type "MA" are checked. For each one, the article's user
					// field decides whether the place is set, e.g. a true value sets PlatzHandle
					// to lagerplatz.
					if (item.RessourceTyp != "MA")
					{
						continue;
					}
					Renlarex.OfficeLine.Data.Entities.Main.ArtikelItem item2 = man.MainDevice.Entities.Artikel.GetItem(item.RessourceNummer, man.Id);
					if (Renlarex.Core.Tools.ConversionHelper.ToBoolean(item2.UserDefinedFields["USER_PpsMaLagerplatzSetzen"].Value))
					{
						flag = true;
						item.PlatzHandle = lagerplatz;
					}
				}
				// Saves only if at least one position changed and the order has a positive handle.
				if (flag && beleg.BelegHandle > 0)
				{
					beleg.Save();
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}
	}
}
