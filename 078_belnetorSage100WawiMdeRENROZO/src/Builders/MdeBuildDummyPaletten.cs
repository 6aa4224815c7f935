/*
 * Pallet-aware variant of MdeBuildDummy. Prepared readies the PalettenManager and copies pallet
 * user fields onto the MDE positions. Executing only runs correction stock postings, dated with
 * the document date. Executed then executes the manager. Printing adds pallet printing without a
 * target document.
 */
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
    public class MdeBuildDummyPaletten : MdeBuildDummy, IMdeBuildEnginePaletten
    {
        public PalettenManager PalettenManager { get; set; }

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
            PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);
        }

        protected override void Prepared()
        {
            PalettenManager.Prepare(ChargenToInsertIfNotExists.Values, SeriennummernToInsertIfNotExists.Values);
            PalettenHelper.UpdatePalettenUserFields(VorbereiteterBeleg, PalettenManager);
        }

        protected override void Executing()
        {
            // With no Belegdatum, default(DateTime) is used as the movement date.
            PalettenManager.SetBewegungsdatumKorrekturLagerbuchungen(VorbereiteterBeleg.Belegdatum.GetValueOrDefault());
            PalettenManager.ExecuteKorrekturLagerbuchungen();
        }

        protected override void Executed()
        {
            // The manager executes in Executed, after every Executing step has finished.
            PalettenManager.Execute();
        }

        protected override void Printing()
        {
            base.Printing();
            PalettenPrintEngine.PalettenPrint(Mandant, this);
        }
    }
}
