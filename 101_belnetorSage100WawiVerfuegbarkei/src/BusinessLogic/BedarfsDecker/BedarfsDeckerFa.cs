/*
 * Plans a production order that covers the demand of a document position, and saves it in a later
 * step. Prepare reuses the order already linked to the position, looking first in the position's
 * property bag and then at the order's demand-causer entries in the database; if none is found, it
 * creates a new order. It then sets the order's quantity, end date and start date, marks it as
 * this module's own order, records the position as a causer, and parks the order and a reference
 * item on the position. Execute must run later on the same position: it picks up the parked order,
 * links pending causer entries, schedules and saves it, and optionally loads it into capacity.
 * Every failure is logged and rethrown.
 */
using Renlarex.Core.Data;
using System;
using System.Linq;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using static belnetor.Sage100.Wawi.Verfuegbarkeit.Enums;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Integration.Feiertage.BusinessLogic;
using belnetor.Shared;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic.BedarfsDecker
{
	/// <summary>
	/// Bedarfsdecker basierend auf "Produktion - Fertigungsauftrag"
	/// </summary>
	public class BedarfsDeckerFa :
		IBedarfsDecker
	{
		public BedarfsDeckerFa()
		{
		}

		/// <summary>
		/// Always reports the production-order mode, the same mode Prepare checks on a previous
		/// reference item before it reuses that item's order.
		/// </summary>
		public Enums.BedarfsdeckerModus BedarfsdeckerModus
		{
			get
			{
				return Enums.BedarfsdeckerModus.Fertigungsauftrag;
			}
		}

        /// <summary>
        /// Builds or refreshes the order without saving it. All results are left on the position
        /// (the order in the property bag, plus the reference items), so Execute depends on this
        /// having run first on the same position object.
        /// </summary>
        public void Prepare(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
		{
			try
			{
				var fa = default(Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg);
				var item = default(Entities.BedarfsDeckerRefItem);

				// ermitteln der letzten RefItem
				if (belPos.Handle > 0)
				{
					// Only positions with a positive handle are searched; for any other position
					// both item and fa stay null and a new order is created. The position's
					// in-memory item is tried before the stored reference data.
					item = Extensions.BelegExt.GetBedarfsDeckerRefItem(belPos, true) ??
						BedarfsDeckerRefData.GetBedarfsDeckerRefItem(man, belPos, true);

					// wenn gefunden = FA holen
					if (item != null &&
						item.Mode == Enums.BedarfsdeckerModus.Fertigungsauftrag)
					{
						// An order is only looked up when the previous item was made in
						// production-order mode; an item from another mode leads to a fresh order.
						fa = GetBeleg(man, belPos);
					}
				}

				// wenn nicht gefunden = neues erzeugen
				var newItem = new Entities.BedarfsDeckerRefItem
				{
					Uuid = belPos.BelPosUuid(),
					BelPosId = belPos.BelPosIdNowOrNew(),
					FaBelId = fa == null ? 0 : fa.BelegHandle,
					// Zurücksetzen
					MengeBasis = 0
				};

				newItem.SetMode(man, Enums.BedarfsdeckerModus.Fertigungsauftrag);
				// Erzeuge FA
				if (fa == null)
				{
					// The three switches are read from the position's short values and only affect
					// a newly created order; a reused order keeps its existing lot-size and
					// capacity settings.
					var useLosgroesse = Renlarex.Core.Tools.ConversionHelper.ToBoolean(belPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitBedarfsdeckerFALosgroesse"]);
					var useSub = Renlarex.Core.Tools.ConversionHelper.ToBoolean(belPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitBedarfsdeckerFAUnterbaugruppen"]);
					var useKap = Renlarex.Core.Tools.ConversionHelper.ToBoolean(belPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitBedarfsdeckerFAKapazitaetsbel"]);

					// FA - Erstellen
					fa = CreateFaBeleg(man, belPos, useSub);

					// Eigenschaften: Losgrößen + Kapazitätsbeachtung
					fa.LossgroessenBeachten = useLosgroesse;
					fa.KapazitaetsBelegungPruefen = useKap;
				}

				// Prepare Bedarfsdecker speichern
				SetBelegPositionBedarfsdeckerFa(belPos, fa);

				// Fertigungsauftrag mit der geforderten Menge terminieren
				decimal menge = belPos.BedarfsdeckerMengeBasis();
                // The base demand quantity is converted to the stock unit before it becomes the
                // order's target quantity.
                menge = belPos.GetMengenCalculator().GetMenge(menge, belnetor.Shared.FromSage.ArtikelMengenart.Lagereinheit, false);

				// Sollmenge setzen
				fa.Sollmenge = menge;
				// The production quantity follows the target quantity, and Recalc(true) runs on
				// these amounts before any dates are set.
				fa.Fertigungsmenge = fa.Sollmenge;
				fa.Recalc(true);

				// Terminierung
				var tmp = belPos.BedarfsdeckerLiefertermin();
				// Both branches leave tmp equal to the position's delivery date, so the
				// demand-cover date never reaches the end date.
				if (tmp != belPos.Liefertermin)
					// abgebender liefertermin RESET
					tmp = belPos.Liefertermin;

				// Soll-Endtermin setzen
				fa.SollEndtermin = tmp.AddKarenzDays(man, fa.Artikelnummer, true);

				// Soll-Starttermin setzen
				var art = belPos.ArtikelVariant(man);
				// A missing replenishment time counts as zero days. Example: wbz 5 moves the end
				// date back five working days, and GetValidDatum then receives that date with 5
				// and -1 for its holiday check.
				var wbz = art.Wiederbeschaffungszeit ?? 0;
				fa.SollStarttermin = new FeiertagManager(man).GetValidDatum(fa.SollEndtermin.AddWorkingDays(man, (int)wbz * -1), (int)wbz, -1);

				// Termimierungsaert auf ASAP fuer Ruecktermin-Pruefung
				fa.TerminierungsArt = 0;
				// GetBeleg checks this flag when searching the database, so only orders carrying
				// it are ever reused for a position.
				fa.set_UserDefinedField("USER_IstVerfuegbarkeitBedarfsdecker", true);

				// Verursacher und Verrechnung
				if (fa.VerursacherCollection == null) fa.VerursacherCollection = new BelegVerursacherCollection();
				belnetor.Sage100.Wawi.Verfuegbarkeit.Entities.BelegVerursacherMitUid eigenVerursacher = null;
				// Looks for a document-type causer entry for this position, for example one left
				// by an earlier Prepare on a reused order.
				var lvV = fa.VerursacherCollection.Find(x =>
							x.VerursacherHandle == belPos.BelPosIdNowOrNew() && // Position
							x.VerursacherTyp == DispositionBedarfsverursacher.Beleg);
				if (lvV != null)
				{
					// The found entry is replaced by a BelegVerursacherMitUid built from it, so
					// the collection holds the type that Execute casts to when it matches entries
					// by Uuid.
					eigenVerursacher = new belnetor.Sage100.Wawi.Verfuegbarkeit.Entities.BelegVerursacherMitUid(lvV);
					fa.VerursacherCollection.Remove(lvV);
					fa.VerursacherCollection.Add(eigenVerursacher);
				}

				// New entries start with zero quantities and carry the position's Uuid, which
				// Execute uses to find them while their causer handle is still 0.
				if (eigenVerursacher == null)
				{
					eigenVerursacher = new belnetor.Sage100.Wawi.Verfuegbarkeit.Entities.BelegVerursacherMitUid
					{
						MengeBasis = 0,
						Menge = 0,
						VerursacherHandle = belPos.BelPosIdNowOrNew(),
						ReferenzHandle = belPos.VorgangspositionsHandleNew,
						VerursacherTyp = Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher.Beleg,
						Uuid = belPos.BelPosUuid()
					};
					fa.VerursacherCollection.Add(eigenVerursacher);
				}

				// Both quantities of the causer are overwritten on every Prepare, for reused and
				// new entries alike, and match the order's target quantity.
				eigenVerursacher.MengeBasis = belPos.BedarfsdeckerMengeBasis();

                eigenVerursacher.Menge = belPos.GetMengenCalculator().GetMenge(
                    belPos.BedarfsdeckerMengeBasis(),
                    belnetor.Shared.FromSage.ArtikelMengenart.Lagereinheit,
                    false);
				// The new reference item gets the current base quantity and demand-cover date and
				// is stored on the position. After it, the previously found item, which may be
				// null, is stored with the flag true.
				newItem.MengeBasis = belPos.BedarfsdeckerMengeBasis();
				newItem.Liefertermin = belPos.BedarfsdeckerLiefertermin();

				// Uuid neu bzw alt
				belPos.SetBedarfsDeckerRefItem(newItem);

				// speichern vorher gefundenes Item
				belPos.SetBedarfsDeckerRefItem(item, true);

			}
			catch (Exception ex)
			{
				// Rethrowing with a bare throw keeps the original stack trace for the caller after
				// logging.
				TraceLog.LogException(ex);
				throw;
			}
		}

        /// <summary>
        /// Completes what Prepare set up and throws code 25020 when no order is parked on the
        /// position.
        /// </summary>
        public void Execute(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
		{
			try
			{
				// Product=>ProductionOrder
				var faBeleg = GetBelegPositionBedarfsdeckerFa(belPos);

				if (faBeleg == null)
					throw new OfficeLineException(25020, "Fertigungsauftrag (Bedarfsdecker) ermmitteln fehlgeschlagen.");

				if (faBeleg.VerursacherCollection != null && faBeleg.VerursacherCollection.Any())
				{
					// Only document-type causers whose handle is still 0 are synchronised, and of
					// those only entries whose Uuid equals the position's Uuid, ignoring case.
					// Each receives the position's handle and process-position handle.
					faBeleg.VerursacherCollection.
						Where(p => (p.VerursacherTyp == Renlarex.OfficeLine.Wawi.Tools.DispositionBedarfsverursacher.Beleg) && (p.VerursacherHandle == 0)). //verursacher der durch den eigenen Bedarfsdecker generiert wurde, muss noch synchronisiert werden
						ForEach(v =>
						{
							var verursacher = v as belnetor.Sage100.Wawi.Verfuegbarkeit.Entities.BelegVerursacherMitUid;
							if (verursacher != null)
							{
								if (string.Equals(verursacher.Uuid, belPos.BelPosUuid(), StringComparison.InvariantCultureIgnoreCase))  // Eintrag gehört dem aktuellen Beleg
									PpsHelper.SynchBelegVerursacherPosWawi(verursacher, belPos.Handle, belPos.VorgangspositionsHandle);
							}
						});
				}

				// An order that is already loaded is unloaded before it is rescheduled, and it is
				// then loaded again even when the position's switch is off.
				bool tmpIstEingelastet = Renlarex.Core.Tools.ConversionHelper.ToBoolean(belPos.GARRITIXProperties.ShortValues["BelnetorVerfuegbarkeitBedarfsdeckerFAEinlasten"]);
				// Auslasten wenn schon eingelastet
				if (faBeleg.IstEingelastet)
				{
					tmpIstEingelastet = true;
					faBeleg.EinlastenUndo();
				}
				// Recalc damit Sollprodukte auch da sind
				faBeleg.Recalc();
				faBeleg.Terminieren();
				if (!faBeleg.Save())
					throw new OfficeLineException(faBeleg.Errors.GetDescriptionSummary());


				// Istmengen anlegen falls vorher schon eingelastet
				if (tmpIstEingelastet)
				{
					if (!faBeleg.Einlasten())
						throw new OfficeLineException(faBeleg.Errors.GetDescriptionSummary());
				}

				// The order is saved a second time to keep the result of loading; this save also
				// runs when no loading took place.
				if (!faBeleg.Save())
					throw new OfficeLineException(faBeleg.Errors.GetDescriptionSummary());
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

        /// <summary>
		/// Bedarfsdecker-Instanz zurückliefern
		/// </summary>
		/// <param name="belPos"></param>
		/// <returns></returns>
        public object GetBedarfsdeckerInstance(Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
		{
			// Returns the parked order, or null when Prepare has not stored one on this position.
			return GetBelegPositionBedarfsdeckerFa(belPos);
		}

		/// <summary>
		/// static Method um an den in der Position abgelegten Fertigungsauftrag zu kommen ohne eine IBedarfsDecker-Instanz zu erstellen
		/// </summary>
		/// <param name="belPos"></param>
		/// <returns></returns>
        static internal Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg GetBelegPositionBedarfsdeckerFa(Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
		{
			// Returns null when the key is absent; a present key is cast directly, so it must hold
			// an order or null.
			var result = default(Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg);

			// Prueft, ob ein neuer Bedarfsdecker angelegt wurde
			if (belPos.GARRITIXProperties.ExistParameter("abaVerfuegbarkeitDeckerFaBeleg"))
				result = (Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg)belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerFaBeleg"];

			return result;
		}

		/// <summary>
		/// static Method um den Fertigungsauftrag in der Position abzulegen
		/// </summary>
		/// <param name="belPos"></param>
		/// <param name="faBeleg"></param>
        static internal void SetBelegPositionBedarfsdeckerFa(Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg faBeleg)
		{
			// Overwrites any order stored earlier for the same position.
			belPos.GARRITIXProperties.ObjectValues["abaVerfuegbarkeitDeckerFaBeleg"] = faBeleg;
		}

		private Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg CreateFaBeleg(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
		{
			// The two-argument overload builds the order without sub-assemblies.
			return CreateFaBeleg(man, belPos, false);
		}

        /// <summary>
        /// The production resource is chosen from the article number, the variant handle and the
        /// account of the position's parent document, and only then is the order created.
        /// </summary>
        private Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg CreateFaBeleg(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos, bool createSub)
		{
			var artikelnummer = belPos.Artikelnummer;
			var artAuspraegungHandle = belPos.AuspraegungsHandle;
			// ermittlung PPS-Ressource
			var fertigungsort = PpsRessourcenProvider.GetPpsRessourcenKopfVariante1(man, artikelnummer, artAuspraegungHandle, belPos.Parent.A0Konto);

			// Fertigungsauftrag anlegen
			var fa = FertigungsAuftragProvider.Create(man, artikelnummer, artAuspraegungHandle, fertigungsort, createSub);

			return fa;
		}

        /// <summary>
        /// Resolves the order first from the position's property bag, then from the database, and
        /// returns null when neither yields one.
        /// </summary>
        private Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg GetBeleg(Renlarex.OfficeLine.Engine.Mandant man, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
		{
			var result = GetBelegPositionBedarfsdeckerFa(belPos);
			if (result != null)
				return result;

			// keiner gefunden oder verursacher-position ist leer
			if (belPos.BelPosIdNowOrNew() == 0)
				return null;

			// Verursacher direkt aus der (E-)DB ermitteln
			var apl = new Renlarex.OfficeLine.Data.QueryParameterList();
			// The query filters by client, causer type 0 and the position id, so only orders that
			// list this position as a document causer are candidates.
			apl.AddClauseParameter("Mandant", man.Id);
			apl.AddClauseParameter("Verursachertyp", (short)0); // 0 = Beleg
			apl.AddClauseParameter("VerursacherID", belPos.BelPosIdNowOrNew()); // Vorgangsposition
			foreach (var verursacher in man.MainDevice.Entities.PpsFaBelegeBedarfVerursacher.GetList(apl))
			{
				// Each candidate is read as a data entity to check its user field; only the first
				// one marked as this module's own order is loaded as a full Beleg and returned.
				var faBeleg = man.MainDevice.Entities.PpsFaBelege.GetItem(verursacher.BelID, man.Id);

				if (faBeleg == null)
					// evtl. der Verursachereintrag wurde gelocht
					continue;

				// Orders without the flag that Prepare sets are skipped, even if they list this
				// position as a causer.
				if (!Renlarex.Core.Tools.ConversionHelper.ToBoolean(faBeleg.UserDefinedFields["USER_IstVerfuegbarkeitBedarfsdecker"].Value))
				{
					// Nur für eigenen Bedarfsdecker übernehmen
					continue;
				}
				else
				{
					result = new Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg(man);
					result.Load(verursacher.BelID);
					break;
				}
			}

			return result;
		}
	}
}
