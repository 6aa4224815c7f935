/*
 * Manages, for each article line of a document, a coverage source (Bedarfsdecker) and an optional
 * request, both stored in the line's GARRITIX property bag under fixed keys. A request only
 * records which mode is wanted and whether it is done. Synchronize turns open requests into real
 * sources, and Execute then runs them and marks matching requests done. CreateBedarfsdecker
 * refuses lines that already have reference data, so the clearing steps inside Synchronize have to
 * run before creation.
 */
using Renlarex.Core.Data;
using System;
using System.Linq;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic.BedarfsDecker;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
	/// <summary>
	/// Keeps one coverage source per document line in the line's GARRITIX property bag, plus an optional
	/// request that marks which mode is still to be created.
	/// </summary>
	public static class BedarfsdeckerManager
	{
		/// <summary>
		/// The 'as' casts return null when the stored object's type does not match its declared
		/// mode. Callers get null then, not an exception.
		/// </summary>
		public static object ConvertBedarfsDecker(IBedarfsDecker decker)
		{
			switch (decker.BedarfsdeckerModus)
			{
				case Enums.BedarfsdeckerModus.DispoStapelEinkauf:
					return decker as BedarfsDeckerDispoStapel;
				case Enums.BedarfsdeckerModus.DispoStapelProduktion:
					return decker as BedarfsDeckerFaStapel;
				case Enums.BedarfsdeckerModus.Bestellung:
					return decker as BedarfsDeckerEk;
				case Enums.BedarfsdeckerModus.Fertigungsauftrag:
					return decker as BedarfsDeckerFa;
				default:
					throw new NotSupportedException(string.Format("Bedarfsdecker-Modus '{0}' nicht unterstüzt.", decker.BedarfsdeckerModus));
			}
		}

		/// <summary>
		/// Erstellt einen Bedarfsdecker.
		/// </summary>
		public static void CreateBedarfsdecker(Mandant man, BelegPosition belPos, Enums.BedarfsdeckerModus bedarfsdeckerModus, bool isRequest)
		{
			try
			{
				// This test uses reference data, not the property bag. A line that already has
				// coverage data cannot get a second source, and this includes a line that only
				// reaches this call through Synchronize.
				if (BedarfsDeckerRefData.HatBedarfsdecker(man, belPos))
					throw new OfficeLineException("Bedarfsdecker bereits vorhanden");

				if (isRequest)
					// Request-Bedarfsdecker bereitssstelen
					SetBedarfsDeckerRequest(belPos, new BedarfsDeckerRequest { BedarfsdeckerModus = bedarfsdeckerModus });
				else
				{
					// Bedarfsdecker bereitssstelen
					var decker = BedarfsDeckerFactory.CreateBedarfsDecker(bedarfsdeckerModus);
					PrepareBedarfsdecker(man, belPos, decker);
					SetBedarfsDecker(belPos, decker);
				}

				// Both branches end here. If the reference item carries a delivery date, the line
				// takes that date and the dependent dates are refreshed.
				var liefertermin = belPos.GetBedarfsDeckerRefItem()?.Liefertermin;
				if (liefertermin != null)
				{
					belPos.SetLiefertermin((DateTime)liefertermin);
					belPos.RefreshLiefertermin(man);
				}

			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// The mode switch lets only the four known modes prepare. A source with any other mode
		/// throws here before it is stored on the line.
		/// </summary>
		private static void PrepareBedarfsdecker(Mandant man, BelegPosition belPos, IBedarfsDecker decker)
		{
			switch (decker.BedarfsdeckerModus)
			{
				case Enums.BedarfsdeckerModus.DispoStapelEinkauf:
				case Enums.BedarfsdeckerModus.DispoStapelProduktion:
				case Enums.BedarfsdeckerModus.Bestellung:
				case Enums.BedarfsdeckerModus.Fertigungsauftrag:
					decker.Prepare(man, belPos);
					break;

				default:
					throw new NotSupportedException(string.Format("Bedarfsdecker-Modus '{0}' nicht unterstüzt.", decker.BedarfsdeckerModus));
			}
		}

		public static void ClearBedarfsdecker(BelegPosition belPos, bool onlyNewPos)
		{
			// When onlyNewPos is true, a line with a positive handle keeps its source data
			// untouched.
			if (onlyNewPos && belPos.Handle > 0) return; //bisher noch nicht gespeichert.
			// These keys cover the source and its reference plus the per-mode detail data. The
			// request key is not among them and is removed only by ClearBedarfsdeckerRequest.
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitBedarfsDeckerRef"))
				belPos.GARRITIXProperties.RemoveParameter("abaVerfuegbarkeitBedarfsDeckerRef");
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitBedarfsDecker"))
				belPos.GARRITIXProperties.RemoveParameter("abaVerfuegbarkeitBedarfsDecker");
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerDispoStapel"))
				belPos.GARRITIXProperties.RemoveParameter("abaVerfuegbarkeitDeckerDispoStapel");
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerDispoStapelPos"))
				belPos.GARRITIXProperties.RemoveParameter("abaVerfuegbarkeitDeckerDispoStapelPos");
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerEKPos"))
				belPos.GARRITIXProperties.RemoveParameter("abaVerfuegbarkeitDeckerEKPos");
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerFaBeleg"))
				belPos.GARRITIXProperties.RemoveParameter("abaVerfuegbarkeitDeckerFaBeleg");
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerFaDispoStapel"))
				belPos.GARRITIXProperties.RemoveParameter("abaVerfuegbarkeitDeckerFaDispoStapel");
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerFaDispoStapelPos"))
				belPos.GARRITIXProperties.RemoveParameter("abaVerfuegbarkeitDeckerFaDispoStapelPos");
		}

		public static void ClearBedarfsdecker(Beleg beleg)
		{
			// Every article line is cleared, including lines that are already saved.
			beleg.PositionenArtikel().ForEach(p => ClearBedarfsdecker(p, false));
		}

		public static void ClearBedarfsdeckerRequest(this BelegPosition belPos)
		{
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitBedarfsdeckerRequest"))
				belPos.GARRITIXProperties.RemoveParameter("abaVerfuegbarkeitBedarfsdeckerRequest");
		}

		public static void ClearBedarfsdeckerRequest(Beleg beleg)
		{
			beleg.PositionenArtikel().ForEach(ClearBedarfsdeckerRequest);
		}

		public static void Execute(Mandant man, Beleg beleg)
		{
			try
			{
				// Lines with a base quantity of zero or less are skipped, as are lines without
				// reference data or without a stored source.
				foreach (var pos in beleg.PositionenArtikel().Where(x => x.MengeBasis > 0))
				{
					var posBedarfsdecker = pos.GetBedarfsDeckerRefItem();
					if (posBedarfsdecker == null) continue;

					var decker = GetBedarfsDecker(pos);
					if (decker == null) continue;
					switch (decker.BedarfsdeckerModus)
					{
						case Enums.BedarfsdeckerModus.DispoStapelEinkauf:
						case Enums.BedarfsdeckerModus.Bestellung:
						case Enums.BedarfsdeckerModus.DispoStapelProduktion:
						case Enums.BedarfsdeckerModus.Fertigungsauftrag:
							decker.Execute(man, pos);
							break;

						default:
							throw new NotSupportedException(string.Format("Bedarfsdecker-Modus '{0}' nicht unterstüzt.", decker.BedarfsdeckerModus));
					}

					var beartarungsdeckerRequest = GetBedarfsDeckerRequest(pos);
					// A request is marked done only when its mode equals the mode of the source
					// that just ran. A request for a different mode stays open.
					if (beartarungsdeckerRequest?.BedarfsdeckerModus == decker.BedarfsdeckerModus) beartarungsdeckerRequest.IstErledigt = true;
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		public static void CreateBedarfsdeckerFaKundenBezogen(Mandant man, BelegPosition belegPosition)
		{
			var bedarfsdeckerRequested = GetBedarfsDeckerRequest(belegPosition);
			// A request is created only when none exists yet, so repeated calls do not add a
			// second one. The call still throws if reference data already exists for the line.
			if (bedarfsdeckerRequested == null) CreateBedarfsdecker(man, belegPosition, Enums.BedarfsdeckerModus.Fertigungsauftrag, true);
		}

		/// <summary>
		/// Runs three passes over the article lines, in this order. Pass one reopens requests whose
		/// target has vanished. Pass two rebuilds sources for open requests. Pass three re-prepares
		/// sources whose delivery date or quantity has moved away from the stored reference.
		/// </summary>
		public static void Synchronize(Mandant man, Beleg beleg)
		{
			try
			{
				//Schritt 1 - FA-Beleg löschen wenn der Beleg in der AB gelöscht wird
				foreach (var pos in beleg.PositionenArtikel())
				{
					var req = GetBedarfsDeckerRequest(pos);
					if (req == null || req.IstErledigt) continue; // Bei IstErledigt, kann der Beleg auch bereits gelöscht sein. Sonst wird gleich im folgenden Code der Beleg auch gelöscht.

					// FA-Beleg wird auch durch Fremdbearbeitung gelöscht.
					var deckerRef = pos.GetBedarfsDeckerRefItem();
					if (deckerRef == null) continue; // noch nicht behandelte Position darf auch noch keinen Decker haben.

					var decker = GetBedarfsDecker(pos);
					if (decker == null) continue;

					// A null instance means the created target no longer exists. The line's source
					// data is then dropped and the request stays open for the second pass.
					var p = decker.GetBedarfsdeckerInstance(pos);
					if (p == null)
					{
						ClearBedarfsdecker(pos, false);
						req.IstErledigt = false; //Bedarfsdecker neu erstellen!
					}
				}

				//Schritt 2 - erstmal alle neu erstellten/änderten Bedarfsdecker löschen.
				foreach (var pos in beleg.PositionenArtikel())
				{
					var req = GetBedarfsDeckerRequest(pos);
					if (req == null || req.IstErledigt) continue;
					// Only unsaved lines are cleared here. A saved line keeps its reference data,
					// so CreateBedarfsdecker would throw for it on the next line.
					ClearBedarfsdecker(pos, true);
					CreateBedarfsdecker(man, pos, req.BedarfsdeckerModus, false);
					req.IstErledigt = true;
				}

				//Schritt 3 - gegebenfalls neuere Daten über Liefertermin nachträglich setzen (z.b. nach einem FA-Beleg löschen Dispostapel wieder anlegen...)
				foreach (var pos in beleg.PositionenArtikel())
				{
					var belegPositionRef = pos.GetBedarfsDeckerRefItem(true)
											?? BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, pos, true); //Hier auch schon gelöschten Ref daten in die DB holen (DBArtBelegupdate)
					if (belegPositionRef == null) continue;
					// For example, reference quantity 10 and line quantity 12 with the same
					// delivery date falls through and re-prepares. Equal date and equal quantity
					// skip the line.
					if (belegPositionRef.Liefertermin == pos.Liefertermin && pos.MengeBasis == belegPositionRef.MengeBasis) continue;

					// When the bag holds no source, a new one is created from the mode stored in
					// the reference item.
					var decker = GetBedarfsDecker(pos) ?? BedarfsDeckerFactory.CreateBedarfsDecker(belegPositionRef.Mode);
					PrepareBedarfsdecker(man, pos, decker);
					SetBedarfsDecker(pos, decker);
				}
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Returns null when the key is missing or holds null. Any non-null value is cast directly
		/// to IBedarfsDecker.
		/// </summary>
		public static IBedarfsDecker GetBedarfsDecker(BelegPosition belPos)
		{
			if(belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitBedarfsDecker"))
			{
				if (((ParameterBagValueCollection<object>)belPos.GARRITIXProperties.ObjectValues)["abaVerfuegbarkeitBedarfsDecker"] == null) return null;
				return (IBedarfsDecker)((ParameterBagValueCollection<object>)belPos.GARRITIXProperties.ObjectValues)["abaVerfuegbarkeitBedarfsDecker"];
			}
			return null;
		}

		private static void SetBedarfsDecker(BelegPosition belPos, IBedarfsDecker decker)
		{
			((ParameterBagValueCollection<object>)belPos.GARRITIXProperties.ObjectValues)["abaVerfuegbarkeitBedarfsDecker"] = decker;
		}

		private static BedarfsDeckerRequest GetBedarfsDeckerRequest(BelegPosition belPos)
		{
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitBedarfsdeckerRequest"))
			{
				if (((ParameterBagValueCollection<object>)belPos.GARRITIXProperties.ObjectValues)["abaVerfuegbarkeitBedarfsdeckerRequest"] == null) return null;
				return (BedarfsDeckerRequest)((ParameterBagValueCollection<object>)belPos.GARRITIXProperties.ObjectValues)["abaVerfuegbarkeitBedarfsdeckerRequest"];
			}
			return null;
		}

		/// <summary>
		/// This is true for any stored request, whether it is done or not.
		/// </summary>
		public static bool HatBedarfsDeckerRequest(BelegPosition belPos)
		{
			var bedarfsDeckerRequest = GetBedarfsDeckerRequest(belPos);
			return bedarfsDeckerRequest != null;
		}

		private static void SetBedarfsDeckerRequest(BelegPosition belPos, BedarfsDeckerRequest decker)
		{
			((ParameterBagValueCollection<object>)belPos.GARRITIXProperties.ObjectValues)["abaVerfuegbarkeitBedarfsdeckerRequest"] = decker;
		}
	}
}
