/*
 * Checks and books stock shortfalls for MDE documents at storage-place level. FehlbestandValidate
 * loads the MDE rows and moves pallet rows to the pallet's storage place. It then groups the rows
 * by article, variant, place, batch and serial number, works out the remaining stock per group and
 * stores an availability flag. FehlbestandBuchen reloads the unbooked rows for the given keys and
 * regroups them the same way. It books each group's missing quantity as a stock posting in one
 * job, then writes the booked flag and error text back per group. Booking reads the stock figures
 * from the loaded rows instead of computing them again.
 */
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration.Lager;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.RENROZO.Chargen;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Helpers
{
	public static class FehlbestandHelper
	{
		/// <summary>
		/// Returns true only when every group has enough stock; an empty key list yields no groups
		/// and so returns true.
		/// </summary>
		public static bool FehlbestandValidate(Mandant mandant, List<MdeBelegKey> mdeBelegKeys)
		{
			// Removes the rows stored for this client and connection ID first; the rows are then
			// read per MDE document and saved again below.
			MdeBelegeLagerbestandData.Delete(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, mandant.MultiUserServiceMain.ConnectionId);
			List<MdeBelegLagerbestand> tmpMdeBelegePositionList = new List<MdeBelegLagerbestand>();
			foreach (MdeBelegKey mdeBelegKey in mdeBelegKeys)
			{
				tmpMdeBelegePositionList.AddRange(MdeBelegeLagerbestandData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(),
					mandant.MultiUserServiceMain.ConnectionId, mandant.Id, mdeBelegKey.SessionID, mdeBelegKey.MachineID, mdeBelegKey.MdeBelID).ToList());
			}
			// The storage place must be resolved and saved before grouping, because the place is
			// part of the grouping key.
			foreach (var item in tmpMdeBelegePositionList)
			{
				InitLagerplatzVersandeinheit(mandant, item);
				MdeBelegeLagerbestandData.Save(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), item);
			}
			// Rows that share client, connection, article, variant, place, batch and serial number
			// form one group, and their quantities are summed.
			var groupByKeys = tmpMdeBelegePositionList.GroupBy(k => new { k.Mandant, k.ConnID, k.Artikelnummer, k.AuspraegungID, k.LagerplatzId, k.Charge, k.Seriennummer });
			var entrys = new List<MdeBelegLagerbestand>();
			foreach (var item in groupByKeys)
			{
				var tmpMdeBelegLagerbestand = new MdeBelegLagerbestand
				{
					Mandant = item.Key.Mandant,
					ConnID = item.Key.ConnID,
					Artikelnummer = item.Key.Artikelnummer,
					AuspraegungID = item.Key.AuspraegungID,
					LagerplatzId = item.Key.LagerplatzId,
					Charge = item.Key.Charge,
					Seriennummer = item.Key.Seriennummer,
					MengeBasis = item.Sum(g => g.MengeBasis),
					MengeBasisCharge = item.Sum(g => g.MengeBasisCharge)
				};
				// Keeps the IDs of the source rows so the per-group result can be written back to
				// each of them.
				tmpMdeBelegLagerbestand.IdList.AddRange(item.Select(g => g.ID));
				// Passes the groups already handled for the same article, variant and place, so
				// stock used by an earlier group is not counted twice.
				InitLagerbestand(mandant, tmpMdeBelegLagerbestand, entrys.Where(i => i.Artikelnummer == item.Key.Artikelnummer && i.AuspraegungID == tmpMdeBelegLagerbestand.AuspraegungID && i.LagerplatzId == item.Key.LagerplatzId).ToList());
				// Must run after InitLagerbestand, which fills the stock fields that this check
				// compares.
				tmpMdeBelegLagerbestand.LagerbestandVorhanden = ValidateArtikelBestand(tmpMdeBelegLagerbestand);
				entrys.Add(tmpMdeBelegLagerbestand);
				MdeBelegeLagerbestandData.UpdateLagerbestandKennzeichen(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), tmpMdeBelegLagerbestand);
			}
			// A null flag counts as false here.
			return entrys.TrueForAll(p => p.LagerbestandVorhanden.GetValueOrDefault());
		}
		/// <summary>
		/// Returns 0 when there are no unbooked rows or no posting could be created; otherwise
		/// returns the handle of the stock job.
		/// </summary>
		public static int FehlbestandBuchen(Mandant mandant, List<MdeBelegLagerbestandKey> keys, ApplicationStateInfo errors)
		{
			List<MdeBelegLagerbestand> mdeBelegLagerbestande = new List<MdeBelegLagerbestand>();
			foreach (var key in keys)
			{
				// Rows already marked as booked are skipped, so a second run books only what is
				// still open.
				var items = MdeBelegeLagerbestandData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, key).Where(f => !f.IstGebucht);
				if (items.Any()) mdeBelegLagerbestande.AddRange(items);
			}
			if (!mdeBelegLagerbestande.Any()) return 0;
			var lagerplatzBuchungen = new List<LagerplatzBuchungContainer>();
			var groupByKeys = mdeBelegLagerbestande.GroupBy(k => new { k.Mandant, k.ConnID, k.Artikelnummer, k.AuspraegungID, k.LagerplatzId, k.Charge, k.Seriennummer });
			foreach (var item in groupByKeys)
			{
				// Quantities are summed, but each stock figure takes the group's maximum, so one
				// value per group is used rather than a total.
				var tmpMdeBelegLagerbestand = new MdeBelegLagerbestand
				{
					Mandant = item.Key.Mandant,
					ConnID = item.Key.ConnID,
					Artikelnummer = item.Key.Artikelnummer,
					AuspraegungID = item.Key.AuspraegungID,
					LagerplatzId = item.Key.LagerplatzId,
					Charge = item.Key.Charge,
					Seriennummer = item.Key.Seriennummer,
					MengeBasis = item.Sum(g => g.MengeBasis),
					MengeBasisCharge = item.Sum(g => g.MengeBasisCharge),
					LagerbestandMengeBasis = item.Max(g => g.LagerbestandMengeBasis),
					LagerbestandChargeMengeBasis = item.Max(g => g.LagerbestandChargeMengeBasis),
					LagerbestandSeriennummerMengeBasis = item.Max(g => g.LagerbestandSeriennummerMengeBasis)
				};
				tmpMdeBelegLagerbestand.IdList.AddRange(item.Select(g => g.ID));
				ArtikelItem tmpArtikelitem = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, tmpMdeBelegLagerbestand.Artikelnummer, true);
				// The posted quantity is the shortfall from GetMengePositionItem, not the full
				// demand.
				var lagerplatzBuchung = LagerbuchungProvider.CreateLagerbuchung(mandant, "ZM", tmpArtikelitem,
					tmpArtikelitem.Varianten.Find(v => v.AuspraegungID == tmpMdeBelegLagerbestand.AuspraegungID),
					GetMengePositionItem(tmpMdeBelegLagerbestand), tmpMdeBelegLagerbestand.LagerplatzId.GetValueOrDefault());
				// A group whose posting cannot be created is dropped and its rows keep their
				// booked flag unchanged.
				if (lagerplatzBuchung == null) continue;
				lagerplatzBuchung.Bewegungsdatum = DateTime.Now.Date;
				// Lists the distinct parameter strings of the group's rows, so the posting can be
				// traced to its MDE rows.
				lagerplatzBuchung.Memo = String.Join(", ", item.Select(g => g.ToParameterString()).Distinct().ToArray());
				// Attaches the group to the posting so the save result can be mapped back to it
				// after SaveLagerbuchungen.
				lagerplatzBuchung.GarritixProperties.ObjectValues["belnetorMdeFehlbestandItem"] = tmpMdeBelegLagerbestand;
				lagerplatzBuchungen.Add(lagerplatzBuchung);
			}

			if (lagerplatzBuchungen.Count == 0) return 0;
			int newLagerJobHandle;
			var lagerJob = LagerbuchungProvider.CreateLagerJob(mandant, mandant.GetMitarbeiternummer(mandant.Benutzer.Name));
			lagerJob.Erfassungsdatum = DateTime.Now.Date;
			// IDs are made distinct within each group only, so an ID appears once for every group
			// that contains it.
			var prefixLagerjob = "Fehlbestände buchen: MDE-Beleg(e) " + String.Join(", ", groupByKeys.SelectMany(g => g.Select(p => p.MdeBelID).Distinct()));
			// Cuts the text to at most 100 characters; for example, a 130-character text keeps its
			// first 100.
			lagerJob.Standardtext = prefixLagerjob.Length <= 100 ? prefixLagerjob : prefixLagerjob.Substring(0, 100);
			LagerbuchungProvider.SaveLagerbuchungen(mandant, lagerplatzBuchungen, lagerJob, true, errors, out newLagerJobHandle, out int appendedToLagerJobHandle);
			lagerplatzBuchungen.ForEach(l =>
			{
				var tmpMdeBelegPosition = (MdeBelegLagerbestand)l.GarritixProperties.ObjectValues["belnetorMdeFehlbestandItem"];
				// A posting counts as booked only if saving left no errors on it.
				tmpMdeBelegPosition.IstGebucht = !l.Errors.Any();
				tmpMdeBelegPosition.Fehlertext = l.Errors.GetDescriptionSummary();
				MdeBelegeLagerbestandData.UpdateVerarbeitetKennzeichen(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), tmpMdeBelegPosition);
			});
			return lagerJob.JobHandle;
		}

		/// <summary>
		/// Quantities are compared only for the parts the group has: the serial stock needs at
		/// least one unit, the batch stock needs the batch quantity, and the base stock always
		/// needs the base quantity. A null on either side of a comparison gives false.
		/// </summary>
		private static bool ValidateArtikelBestand(MdeBelegLagerbestand pos)
		{
			int menge = 1;
			bool available = true;
			if (!String.IsNullOrWhiteSpace(pos.Seriennummer)) available = available && (pos.LagerbestandSeriennummerMengeBasis >= menge);
			if (!String.IsNullOrWhiteSpace(pos.Charge)) available = available && (pos.LagerbestandChargeMengeBasis >= pos.MengeBasisCharge);
			available = available && (pos.LagerbestandMengeBasis >= pos.MengeBasis);
			return available;
		}
		/// <summary>
		/// Does nothing for rows without a shipping unit, for an unknown pallet, or for a pallet
		/// with place 0; otherwise the pallet's place replaces the row's place.
		/// </summary>
		private static void InitLagerplatzVersandeinheit(Mandant mandant, MdeBelegLagerbestand pos)
		{
			if (!pos.Versandeinheit.HasValue) return;
			var ps = new PaletteData();
			var pItem = ps.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, pos.Versandeinheit.GetValueOrDefault(), pos.Belegjahr.GetValueOrDefault());
			if (pItem == null || pItem.LagerplatzID.GetValueOrDefault() == 0) return;
			pos.LagerplatzId = pItem.LagerplatzID.GetValueOrDefault();
		}
		/// <summary>
		/// Every stock figure is the stock at the group's place minus what earlier groups in
		/// artikelLpItems already claim. Example: 10 in stock and an earlier group of 4 leave 6,
		/// which fails a demand of 7.
		/// </summary>
		private static void InitLagerbestand(Mandant mandant, MdeBelegLagerbestand item, List<MdeBelegLagerbestand> artikelLpItems)
		{
			var tmpArtikelitem = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, item.Artikelnummer, true);
			if (!String.IsNullOrWhiteSpace(item.Charge))
			{
				var chargenBestand = LagerbestandData.GetChargeBestand(mandant, tmpArtikelitem, item.AuspraegungID, new string[] { item.Charge }, new int[] { item.LagerplatzId.GetValueOrDefault() }, null, false);
				// Only earlier groups with the same batch reduce the batch stock.
				var lpChargenmenge = artikelLpItems.Where(i => i.Charge == item.Charge).Sum(i => i.MengeBasisCharge);
				item.LagerbestandChargeMengeBasis = (chargenBestand != null ? chargenBestand.Sum(b => b.MengeBasis) : decimal.Zero) - lpChargenmenge;
			}
			if (!String.IsNullOrWhiteSpace(item.Seriennummer))
			{
				var seriennummerBestand = LagerbestandData.GetSeriennummerBestand(mandant, tmpArtikelitem, item.AuspraegungID, new string[] { item.Seriennummer }, new int[] { item.LagerplatzId.GetValueOrDefault() }, null, false);
				// Each earlier group with the same serial number claims one unit, whatever its
				// quantity.
				int lpSerienmenge = artikelLpItems.Count(i => i.Seriennummer == item.Seriennummer);
				item.LagerbestandSeriennummerMengeBasis = (seriennummerBestand != null ? seriennummerBestand.Sum(b => b.MengeBasis) : decimal.Zero) - lpSerienmenge;
			}
			var lagerBestand = LagerbestandData.GetLagerBestand(mandant, tmpArtikelitem, item.AuspraegungID, new int[] { item.LagerplatzId.GetValueOrDefault() }, null, false);
			// The base stock is reduced by all earlier groups at this place, whatever their batch
			// or serial number.
			var artikelLpMenge = artikelLpItems.Sum(i => i.MengeBasis);
			item.LagerbestandMengeBasis = (lagerBestand != null ? lagerBestand.Sum(b => b.MengeBasis) : decimal.Zero) - artikelLpMenge;
		}
		private static belnetor.Shared.MengePositionItem GetMengePositionItem(MdeBelegLagerbestand item)
		{
			var mengePositionItem = new belnetor.Shared.MengePositionItem
			{
				LagerPlatzId = item.LagerplatzId.GetValueOrDefault(),
				MengeBasis = GetMengeBasis(item),
			};
			// The batch gets the whole posted quantity; a serial number is added with no quantity
			// of its own.
			if (!String.IsNullOrWhiteSpace(item.Charge)) mengePositionItem.Chargen.Add(new belnetor.Shared.ChargePositionItem { Charge = item.Charge, Menge = mengePositionItem.MengeBasis });
			if (!String.IsNullOrWhiteSpace(item.Seriennummer)) mengePositionItem.Seriennummern.Add(new belnetor.Shared.SeriennummerPositionItem { Seriennummer = item.Seriennummer });
			return mengePositionItem;
		}

		/// <summary>
		/// Returns demand minus remaining stock for the relevant level. Example: a demand of 7 with
		/// 6 remaining books 1.
		/// </summary>
		private static decimal GetMengeBasis(MdeBelegLagerbestand item)
		{
			if (String.IsNullOrWhiteSpace(item.Charge) && String.IsNullOrWhiteSpace(item.Seriennummer))
			{
				return (item.MengeBasis.GetValueOrDefault() - item.LagerbestandMengeBasis.GetValueOrDefault());
			}
			// A batch takes priority, so a group with both a batch and a serial number uses the
			// batch figures.
			if (!String.IsNullOrWhiteSpace(item.Charge))
			{
				return (item.MengeBasisCharge.GetValueOrDefault() - item.LagerbestandChargeMengeBasis.GetValueOrDefault());
			}
			// Books the one needed unit minus the remaining serial stock. Example: a remaining stock of 0 books 1.
			return (decimal.One - item.LagerbestandSeriennummerMengeBasis.GetValueOrDefault());
		}
	}
}
