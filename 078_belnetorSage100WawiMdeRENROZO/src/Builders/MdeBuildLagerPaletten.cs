/*
 * Imports stock movements and links the pallets scanned on each reference to the stock booking the
 * base builds for it. Each pallet line takes the reference's quantity at the parent place, is
 * booked from the origin place to the target place, stores its movement, and marks the booking
 * with the short-valued flag -1. Prepared passes the batches and serial numbers to PalettenManager
 * before the user fields are updated. Executing assigns the stock job and runs the dated
 * correction bookings, then runs the base booking and the pallet manager, and finally writes every
 * booking to the pallet stock data.
 */
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.RENROZO.Seriennummern;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
    /// <summary>
    ///     Represents an engine for mde lager imports
    /// </summary>
    public class MdeBuildLagerPaletten : MdeBuildLager, IMdeBuildEnginePaletten
    {
        public PalettenManager PalettenManager { get; set; }

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
            // The pallet pipeline replaces the one the base set for this document type.
            PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);
        }

        protected override void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, LagerplatzBuchungContainer buchung)
        {
            foreach (var palMde in referenz.Paletten)
            {
                PalettePosItem pal = palMde.PalettePosition();

                pal.SetMenge(referenz.ToMengePositionItem(referenz.Parent.LagerPlatzID));

                PaletteBewegung pb = PalettenManager.AddPalPosReference2Lagerbuchung(
                    pal.ToPalPosReference(),
                    buchung,
                    referenz.Parent.HerkunftsLPKennung,
                    referenz.Parent.LagerPlatzID,
                    !palMde.GescanntMitVersandeinheit.HasValue);

                palMde.SetPaletteBewegung(pb);

                buchung.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
            }
        }

        protected override void Prepared()
        {
            PalettenManager.Prepare(ChargenToInsertIfNotExists.Values, SeriennummernToInsertIfNotExists.Values);
            PalettenHelper.UpdatePalettenUserFields(VorbereiteterBeleg, PalettenManager);
        }

        protected override void Executing()
        {
            // The job must be set before ExecuteKorrekturLagerbuchungen, which reads it from the
            // manager.
            LagerJob = GetLagerJob();
            PalettenManager.LagerJobKorrekturbuchungen = LagerJob;
            PalettenManager.SetBewegungsdatumKorrekturLagerbuchungen(VorbereiteterBeleg.Belegdatum.GetValueOrDefault());

            PalettenManager.ExecuteKorrekturLagerbuchungen();
            base.Executing();
            PalettenManager.Execute();

            // Runs after the pallet manager has executed, once for each collected booking.
            Lagerbuchungen.ForEach(b => PalettenDataLager.Insert(Mandant, b));
        }

        protected override void Printing()
        {
            base.Printing();
            PalettenPrintEngine.PalettenPrint(Mandant, this);
        }

    }
}
