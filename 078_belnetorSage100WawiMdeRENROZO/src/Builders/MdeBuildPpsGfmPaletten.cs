/*
 * Imports production feedback and links the scanned pallets to the article-type feedback of the
 * production order. For a correction, the feedbacks tied to the referenced pallets are queued for
 * deletion. Executing prepares the feedback manager, deletes the queued feedbacks together with
 * their pallet records, runs the dated correction bookings and the base booking, and then executes
 * the feedback manager and the pallet manager. Pallet records are written only for feedbacks that
 * preparation marked with the short-valued flag -1.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Pps;
using belnetor.Shared;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
    /// <summary>
    ///     Represents an engine for mde Pps imports
    /// </summary>
    public class MdeBuildPpsGfmPaletten : MdeBuildPpsGfm, IMdeBuildEnginePaletten
    {
        /// <summary>
        /// Holds each feedback linked to a pallet only once, because the Contains check stops
        /// duplicates.
        /// </summary>
        private readonly List<Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung> _rmsMitPaletten = new List<Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung>();
        public PalettenManager PalettenManager { get; set; }

        /// <summary>
        /// Created in AssignPalettenPrepare, so AssignPalettenExecute works only after that method
        /// has run.
        /// </summary>
        private PpsRmManager PpsRmManager { get; set; }

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
            PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);
        }

        protected override void PrepareRueckmeldungen2Delete(IEnumerable<MdeBelegPositionReferenz> referenzen)
        {
            // Outside a correction booking nothing is queued for deletion.
            if (!IstKorrekturBuchung)
                return;
            RueckmeldungenContainerToDelete rms = PpsRueckmeldungenHelper.PrepareRueckmeldungen2Delete(Mandant, PalettenManager, referenzen);
            // A null result adds nothing to the deletion list.
            if(rms!=null)
                rmsToDelete.AddRange(rms.Rueckmeldungen.Values);
        }

        protected override void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, GesamtFm gesFm)
        {
            foreach (var palMde in referenz.Paletten.Where(p=>p.PalettePosition() != null))
            {
               // Looks for the first article-type feedback that belongs to the production order's
               // document.
               var rmHE = gesFm.Rueckmeldungen.Find(r => r.RueckmeldungTyp == (int)RueckmeldungTypType.Artikel && r.BelegHandle == gesFm.FaBeleg.BelegHandle);

               // If there is no such feedback, or it has no article number, the method returns and
               // skips every remaining pallet of this reference.
               if (rmHE == null || string.IsNullOrWhiteSpace(rmHE.Artikelnummer))
                   return;


               PalettePosItem pal = palMde.PalettePosition();
               if(pal==null)
                   continue;

               // The pallet line takes the reference's quantity at the parent storage place before
               // the production details are set on the pallet master.
               pal.SetMenge(referenz.ToMengePositionItem(referenz.Parent.LagerPlatzID));

               PalettenHelper.SetPalStammProduktionsDetails(Mandant, rmHE, referenz.Parent, PalettenManager, pal);

                // The pallet is linked to the feedback with no origin place and with the
                // reference's storage place as target; the last argument is true when the pallet
                // was scanned without a Versandeinheit.
                PaletteBewegung pb = PalettenManager.AddPalPosReference2PpsRm(
                    pal.ToPalPosReference(),
                    rmHE,
                    null, 
                    referenz.Parent.LagerPlatzID,
                    !palMde.GescanntMitVersandeinheit.HasValue);

                // This flag is what AssignPalettenExecute later checks to decide whether pallet
                // data is inserted for the feedback.
                rmHE.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;

                palMde.SetPaletteBewegung(pb);

                if (!_rmsMitPaletten.Contains(rmHE))
                    _rmsMitPaletten.Add(rmHE);
             }


        }

        protected override void Prepared()
        {
            PalettenManager.Prepare(ChargenToInsertIfNotExists.Values, SeriennummernToInsertIfNotExists.Values);
            PalettenHelper.UpdatePalettenUserFields(VorbereiteterBeleg, PalettenManager);
        }

        protected override void Executing()
        {
            // Must come first in Executing, because it creates PpsRmManager for the execute step.
            AssignPalettenPrepare();

            if (rmsToDelete != null)
            {
                // Each queued feedback loses its pallet data first, and then the feedback itself
                // is deleted.
                foreach (Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung rm in rmsToDelete.Rueckmeldungen.Values)
                {
                    PalettenDataPps.Delete(Mandant, rm.RueckmeldungsHandle);
                    rm.Delete(true, false);
                }
            }

            PalettenManager.SetBewegungsdatumKorrekturLagerbuchungen(VorbereiteterBeleg.Belegdatum.GetValueOrDefault());
            PalettenManager.ExecuteKorrekturLagerbuchungen();
            // The base feedback booking runs after the corrections and before the pallet
            // assignment is executed.
            base.Executing();

            AssignPalettenExecute();
            PalettenManager.Execute();
        }

        protected override void Printing()
        {
            base.Printing();
            PalettenPrintEngine.PalettenPrint(Mandant, this);
        }

        private void AssignPalettenPrepare()
        {
            PpsRmManager = new PpsRmManager(Mandant, PpsRmData.GetConfig(Mandant), PalettenManager);

            // Only article-type feedbacks from all overall feedbacks are prepared.
            foreach (Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung rm in GesamtFms.SelectMany(g => g.Rueckmeldungen.Where(r => r.RueckmeldungTyp == (int)RueckmeldungTypType.Artikel)))
                PpsRmManager.Prepare(rm, null);
        }

        private void AssignPalettenExecute()
        {
            PpsRmManager.Execute();

            // Only feedbacks that carry the flag are looked at, and pallet data is inserted only
            // where its value is -1.
            foreach(var rm in GesamtFms.SelectMany(g => g.Rueckmeldungen.Where(r=>r.GarritixProperties.ExistParameter("belnetorRVBIgnoreGARRITIX"))))
            {
                if (rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] == -1)
                    PalettenDataPps.Insert(Mandant, rm);
            }
        }
    }
}
