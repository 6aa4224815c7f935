using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Sage100.Reservierungen.ReservierungErfassung;
using belnetor.Sage100.Reservierungen.RealTimeData.AppDesigner;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;

namespace belnetor.Sage100.Reservierungen.RealTimeData.Helper
{
	/// <summary>
	/// Static helpers for the production order (FA) side of reservation entry. Each public method
	/// logs any exception to TraceLog and rethrows it, so the calling menu handler still sees the
	/// failure.
	/// </summary>
	public static class ErfassungsHelperPps
	{
		/// <summary>
		/// Ermittlung der ausgewählten, nicht gelöschten Fertigungsbelegposition
		/// </summary>
		public static BelegPosition GetSelectedBelegPosition(Beleg faBeleg)
		{
			// Current Bag Info
			var belegPosition =
				faBeleg.Positionen.FirstOrDefault(
					p =>
						p.Bag.ExistParameter("IsSelected") &&
						p.Bag.ShortValues["IsSelected"].ToBoolean() &&
						(!p.Bag.ExistParameter("IsDeleted") || !p.Bag.ShortValues["IsDeleted"].ToBoolean()));
			// Returns the first position whose bag has IsSelected set to true and that is not
			// flagged IsDeleted. A missing IsDeleted entry counts as not deleted. If nothing
			// matches, the result is null.
			return belegPosition;
		}

		/// <summary>
		/// Ermittlung der Infos pro Position für die UI Anforderungen
		/// </summary>
		/// <param name="mandant"></param>
		/// <param name="faBeleg">FA-System Beleg</param>
		/// <param name="faPos">FA-System Position</param>
		/// <param name="resParameter">Reservierung Position Parameter</param>
		public static void PreparePpsPosition(Mandant mandant, Beleg faBeleg, BelegPosition faPos, ReservierungenErfassungsParameter resParameter)
		{
			// Fills the display texts and quantity hints that the reservation entry controls bind
			// to, all stored on the position's GARRITIXProperties.
			try
			{
				// Position Belegkopf Informationen für Anzeige in der Reservierung Controls
				var strBelegInfo = $"Fertigungsauftrag {faBeleg.BelegHandleIntern}";

				string strKundennummer;
				string strKundenMatchcode;
				// The customer number and matchcode go into the header text only when the helper
				// reports a sales document as the cause. Otherwise the text stays as just the
				// order handle.
				bool blVerkaufBeleg = BasicFunctions.GetVerursacherVerkaufKontoFaBeleg(mandant, faBeleg,
					out strKundennummer,
					out strKundenMatchcode);
				if (blVerkaufBeleg)
				{
					strBelegInfo += " " + strKundennummer + " - " + strKundenMatchcode;
				}

				// Position Informationen für Anzeige in der Reservierung Controls
				var reservierungenInfoList = ReservierungsFunctions.GetReservierungenInfoPps(faPos);

				// Every quantity is formatted with the position's MengeNks decimals in the UI
				// culture. For example, 12.5 with MengeNks 2 shows as "12.50" in English or
				// "12,50" in German.
				var strMenge = faPos.Fertigungsmenge.ToString($"N{faPos.MengeNks}",
					CultureInfo.CurrentUICulture);

				var mengeReserviert = reservierungenInfoList.Sum(p => p.Reserve)
					.ToString($"N{faPos.MengeNks}", CultureInfo.CurrentUICulture);

				// The remaining quantity still to select is the production quantity minus the
				// summed Reserve. It can go negative when more is reserved than needed. For
				// example, 10 needed with 12 reserved gives -2.
				var mengeOffen = (faPos.Fertigungsmenge - reservierungenInfoList.Sum(p => p.Reserve)).ToString($"N{faPos.MengeNks}",
					CultureInfo.CurrentUICulture);

				var strPosInfo = faPos.Artikelnummer + " " + faPos.Matchcode + " - " + strMenge + " " +
								 faPos.Lagermengeneinheit;

				// This open quantity is different from the one above. It is based on the quantity
				// already produced (IstMenge), not on reservations. For example, 10 with IstMenge
				// 4 gives 6.
				var mengeOffenFaPos =
					(faPos.Fertigungsmenge - faPos.IstMenge).ToString($"N{faPos.MengeNks}",
					CultureInfo.CurrentUICulture);

				var strMengenhinweis = "Menge ausgewählt: " + mengeReserviert + " / benötigt: " + strMenge +
									   " / offen: " +
									   mengeOffen +
									   " / offen Fa-Pos: " + mengeOffenFaPos;

				// The raw decimals are stored alongside the formatted hint text, so the screen can
				// use the numbers without parsing the culture-formatted strings.
				faPos.GARRITIXProperties.DecimalValues[AppDesignerConstants.Datenstrukturen.FaBelegPosition.SumMengeReserviert] =
					reservierungenInfoList.Sum(p => p.Reserve);
				faPos.GARRITIXProperties.DecimalValues[AppDesignerConstants.Datenstrukturen.FaBelegPosition.MengeVorPosOffen] = faPos.Fertigungsmenge - faPos.IstMenge;

				faPos.GARRITIXProperties.StringValues[AppDesignerConstants.Datenstrukturen.FaBelegPosition.BelegInfo] = strBelegInfo;
				faPos.GARRITIXProperties.StringValues[AppDesignerConstants.Datenstrukturen.FaBelegPosition.PosInfo] = strPosInfo;
				faPos.GARRITIXProperties.StringValues[AppDesignerConstants.Datenstrukturen.FaBelegPosition.HinweisMengeReserviert] =
					strMengenhinweis;

				// Chargenpflicht
				var artikelItem = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, faPos.RessourceNummer, true);

				// A null Chargenpflicht value is stored as 0.
				faPos.GARRITIXProperties.IntegerValues[AppDesignerConstants.Datenstrukturen.FaBelegPosition.Chargenpflicht] = artikelItem.Chargenpflicht.GetValueOrDefault().ToInt32(); // dalnoViapflicht
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Ermittlung der Reservierungs- und Lagerplatzinfos pro Fertigungsauftrag Position
		/// </summary>
		/// <param name="mandant"></param>
		/// <param name="faBeleg">FA-System Beleg</param>
		/// <param name="pos">FA-System Position</param>
		/// <param name="resParameter">Reservierung Position Parameter</param>
		public static void PreprareReservierungenInfoFaBelegPosition(Mandant mandant, Beleg faBeleg, BelegPosition pos, ReservierungenErfassungsParameter resParameter)
		{
			// Reloads the candidate list from the store into the position, optionally filtered and
			// sorted by the user's entry settings.
			try
			{
				// Init
				ReservierungsFunctions.ResetReservierungenInfoPps(pos);

				// Position Informationen für Anzeige in der Reservierung Controls
				var reservierungenInfoList = ReservierungInfoDataPps.Get(mandant, faBeleg, pos);

				// Unless the user chose to show existing reservations, only the reserved entries
				// are kept.
				if (!resParameter.ShowReservierungenVorhanden)
					reservierungenInfoList = reservierungenInfoList.FilterReserved();

				// sortReserviert is always None here, so sorting depends only on whether a sort
				// setting is present.
				var sortReserviert = ReservierungWirkung.None;
				if (!string.IsNullOrWhiteSpace(resParameter.Sortierung) &&
					sortReserviert != ReservierungWirkung.Ignoriert)
					reservierungenInfoList = ErfassungsHelper.SortReservierungenInfoList(reservierungenInfoList,
						resParameter.Sortierung);

				ReservierungsFunctions.SetReservierungenInfoPps(pos, reservierungenInfoList);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Ausführung der Reservierungslogik für Fertigungsauftrag Position
		/// </summary>
		/// <param name="mandant"></param>
		/// <param name="beleg">FA-System Beleg</param>
		/// <param name="pos">FA-System Position</param>
		public static void ExecuteReservierungenFaBelegPosition(Mandant mandant, Beleg beleg, BelegPosition pos)
		{
			// Persists the reservations edited on the screen, then reloads the position's caches
			// from what was stored. The order matters: the info store is written first, then the
			// reservation table is saved, then the info is read back.
			try
			{
				// Wurde in der Erfassung in der Position ein Änderung vorgenommen?
				var isDirty = pos.GARRITIXProperties.IntegerValues[AppDesignerConstants.Datenstrukturen.FaBelegPosition.BelnetorReservierungDirty].ToInt16() != 0;

				// Positions the user did not change are skipped, so their stored reservations are
				// not rewritten.
				if (!isDirty)
					return;

				// Übernahme der Informationen aus der Erfassung
				// Übergabe der geänderten Reservierungen an den ReservierungenInfo Speicher
				var reservierungenInfoList = ReservierungsFunctions.GetReservierungenInfoPps(pos);

				// Datenspeicher setzen
				ReservierungInfoDataPps.Set(mandant, beleg, pos, reservierungenInfoList);

				// Immer einen aktuellen Reservierungscache bereitstellen
				var reservierungenList = ReservierungsFunctions.GetReservierungenPps(pos, false);

				// The reservation list is saved before the info is re-read, so the reloaded info
				// reflects the newly stored reservations.
				ReservierungData.Save(mandant, reservierungenList, false);

				// Reservierungen-Controller und FA-Pos ReservierungenPosLoad aktualisieren
				ReservierungsFunctions.SetReservierungenPps(pos, reservierungenList, false);

				// Aktualisierung des FA-Pos Datenspeicher, damit die aktuellen Reservierungen mit übergeben werden
				var reservierungsInfoList = ReservierungInfoDataPps.Get(mandant, beleg, pos) ??
											new ReservierungenInfoList();

				// FA-Pos ReservierungenInfo aktualisieren
				ReservierungsFunctions.SetReservierungenInfoPps(pos, reservierungsInfoList);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// When a production order is discarded, the reservations of each MA position are restored
		/// from their loaded state and saved.
		/// </summary>
		public static void AfterBelegVerwerfen(Mandant mandant, Beleg beleg)
		{
			try
			{
				foreach (var pos in beleg.Positionen.Where(p => p.RessourceTyp == "MA"))
				{
					AfterBelegPositionVerwerfen(mandant, pos);
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw ex;
			}
		}

		private static void AfterBelegPositionVerwerfen(Mandant mandant, BelegPosition pos)
		{
			try
			{
				// Passing true fetches the reservations as they were loaded, which become the
				// current set again. Passing false afterwards reads that restored current set for
				// saving.
				var reservierungenList = ReservierungsFunctions.GetReservierungenPps(pos, true);
				ReservierungsFunctions.SetReservierungenPps(pos, reservierungenList, false);

				var setReservierungenList = ReservierungsFunctions.GetReservierungenPps(pos, false);
				ReservierungData.Save(mandant, setReservierungenList, false);
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw ex;
			}
		}

		/// <summary>
		/// Recomputes, for every reservation info entry on the position, the list of documents that
		/// caused the reservation, using that entry's batch (Charge).
		/// </summary>
		public static void ReservierungenInfoVerursacherAktualisieren(Mandant man, BelegPosition position)
		{
			try
			{
				var reservierungsInfos = ReservierungsFunctions.GetReservierungenInfoPps(position);
				foreach (var reservierungsInfo in reservierungsInfos)
				{
					var hatCharge = true;
					// An empty or blank Charge is passed on as "no batch".
					if (string.IsNullOrWhiteSpace(reservierungsInfo.Charge))
					{
						hatCharge = false;
					}

					// The article does not depend on the loop variable, so it is loaded again for
					// every entry with the same result.
					var artikelItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, position.RessourceNummer, true);

					reservierungsInfo.Verursacher = ReservierungInfoData.GetReservierungInfoVerursacher(man,
						artikelItem, position.AuspraegungsHandle, reservierungsInfo.Charge, hatCharge);
				}
			}
			catch (Exception ex)
			{
				// Unlike the other methods, this one rethrows without logging.
				throw ex;
			}
		}
	}
}
