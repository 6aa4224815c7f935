using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Pps;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Engine.Utilities;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.Shared.Core;
using Renlarex.OfficeLine.Data.Entities.Main;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
	/// <summary>
	/// Summary Description for PpsRm.
	/// </summary>
	public class MdeBuildPpsRmPaletten : belnetor.Sage100.Wawi.Mde.Builders.MdeBuildPpsRm, IMdeBuildEnginePaletten
	{
		#region Properties

		/// <summary>
		/// Rückgabe der FA-Beleg-Objekte
		/// </summary>
		public Dictionary<int, Beleg> FaBelege { get; } = new Dictionary<int, Beleg>();

		/// <summary>
		/// Der Palettenmanager.
		/// </summary>
		public PalettenManager PalettenManager { get; set; }

		/// <summary>
		/// Created in AssignPalettenPrepare during Executing; AssignPalettenExecute relies on that
		/// call having happened first.
		/// </summary>
		private PpsRmManager PpsRmManager { get; set; }

		#endregion

		#region Initialize und Vorbereitung

        private void InitFaBelId()
		{
			// Only fills FaBelID when it is still 0 and Empfaenger is set, so an ID set elsewhere
			// is never overwritten by the Empfaenger value.
			if (!string.IsNullOrEmpty(VorbereiteterBeleg.Empfaenger) && VorbereiteterBeleg.FaBelID == default(int))
				VorbereiteterBeleg.FaBelID = ConversionHelper.ToInt32(VorbereiteterBeleg.Empfaenger);
		}

        /// <summary>
        /// Bereitet die Paletten Positions-Referenzen vor.
        /// </summary>
        /// <param name="referenz">Die Preferenz.</param>
        /// <param name="rm">Die Rückmeldung</param>
        protected override void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, Rueckmeldung rm)
		{
			// References whose pallet position is null are skipped and get no pallet movement.
			foreach(var pr in referenz.Paletten.Where(p => p.PalettePosition() != null))
			{
				var palettePosItem = pr.PalettePosition();
				palettePosItem.SetMenge(referenz.ToMengePositionItem(referenz.Parent.LagerPlatzID));

				PalettenHelper.SetPalStammProduktionsDetails(Mandant, rm, referenz.Parent, PalettenManager, palettePosItem);

			    // The last argument is true when the pallet was not scanned with a shipping unit.
			    PaletteBewegung palBewegung = PalettenManager.AddPalPosReference2PpsRm(palettePosItem.ToPalPosReference(), rm, referenz.Parent.HerkunftsLPKennung, referenz.Parent.LagerPlatzID, !pr.GescanntMitVersandeinheit.HasValue);
				
                pr.SetPaletteBewegung(palBewegung);
				// Marks this feedback so Executing writes its pallet GARRITIX rows after the base
				// insert; only the value -1 triggers that insert.
				rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
			}
 		}

		/// <summary>
		/// Bereitet die Löschung der Rückmeldungen vor
		/// </summary>
		/// <param name="referenzen">Die Preferenzen.</param>
		protected override void PrepareRueckmeldungen2Delete(IEnumerable<MdeBelegPositionReferenz> referenzen)
		{
			// Feedbacks are deleted only for a correction booking; otherwise nothing is queued.
			if (!IstKorrekturBuchung)
				return;

			var rvRm2Delete = PpsRueckmeldungenHelper.PrepareRueckmeldungen2Delete(Mandant, PalettenManager, referenzen);
			if (rvRm2Delete != null)
				rmsToDelete.AddRange(rvRm2Delete.Rueckmeldungen.Values);
		}

		/// <summary>
		/// Initialisiert den Build Vorgang.
		/// </summary>
		/// <param name="man">Der Mandant.</param>
		/// <param name="belegjahr">Die Belegjahr.</param>
		/// <param name="mdeBeleg">Der Mde Beleg.</param>
		/// <param name="errors">Die Errors.</param>
		/// <param name="autoVerarbeiten">Die AV.</param>
		public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
		{
			base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);

			// Runs after base.Initialize, which provides VorbereiteterBeleg.
			InitFaBelId();
			PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);
		}
		#endregion

		#region Ausführung
		/// <summary>
		/// Führt die Rückmeldung aus.
        /// </summary>
		protected override void Executing()
        {
			// Pallet data of each deleted feedback is removed before the feedback itself, using
			// its handle.
			if (rmsToDelete != null)
				foreach(var rm in rmsToDelete.Rueckmeldungen.Values)
				{
					PalettenDataPps.Delete(Mandant, rm.RueckmeldungsHandle);
					rm.Delete(true, false);
				}

			// Correction stock bookings take the document date; a missing date falls back to the
			// DateTime default.
			PalettenManager.SetBewegungsdatumKorrekturLagerbuchungen(VorbereiteterBeleg.Belegdatum.GetValueOrDefault());
			PalettenManager.ExecuteKorrekturLagerbuchungen();
			// Must run before base.Executing so the type-2 feedbacks are prepared before they are
			// inserted.
			AssignPalettenPrepare();

			// einfügen der RMs und der Paletten
			base.Executing();

			// Pallet assignments and the manager run only after base.Executing has inserted the
			// feedbacks and pallets.
			AssignPalettenExecute();
			PalettenManager.Execute();

			// Die Paletten DCMs einfügen (falls vorhanden)
			foreach (var rm in Rueckmeldungen.Where(r => r.GarritixProperties.ExistParameter("belnetorRVBIgnoreGARRITIX")))
				if (rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] == -1)
					PalettenDataPps.Insert(Mandant, rm);
		}
		#endregion

		#region Nachher
		/// <summary>
		/// Methode wird nach der Verarbeitung der Builder-Pipeline ausgeführt. 
		/// </summary>
		protected override void Prepared()
		{
			// Pallets are prepared with the batches and serial numbers collected during the
			// pipeline.
			PalettenManager.Prepare(ChargenToInsertIfNotExists.Values, SeriennummernToInsertIfNotExists.Values);
			PalettenHelper.UpdatePalettenUserFields(VorbereiteterBeleg, PalettenManager);
		}
		#endregion

		#region Drucken
		/// <summary>
		/// Druckt die Belege, falls notwendig
		/// </summary>
		protected override void Printing()
		{
			base.Printing();

			PalettenPrintEngine.PalettenPrint(Mandant, this);
		}
		#endregion

		#region Assign Palettenbewegungen
		/// <summary>
		/// Vorbereitung der Bewegungen.
		/// </summary>
		private void AssignPalettenPrepare()
		{
			PpsRmManager = new PpsRmManager(Mandant, PpsRmData.GetConfig(Mandant), PalettenManager);
			// Only feedbacks with RueckmeldungTyp 2 get pallet movements prepared.
			foreach (var rm in Rueckmeldungen.Where(r => r.RueckmeldungTyp == 2))
			{
				PpsRmManager.Prepare(rm);
			}
		}

		/// <summary>
		/// Ausführung der Bewegungen.
		/// </summary>
		private void AssignPalettenExecute()
		{
			PpsRmManager.Execute();
		}
		#endregion
	}
}
