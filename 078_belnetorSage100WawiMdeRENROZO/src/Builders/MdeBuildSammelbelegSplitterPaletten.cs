using System.Collections.Generic;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
    /// <summary>
    /// Summary description for MdeBuildSammelbelegSplitterPaletten.
    /// </summary>
    public class MdeBuildSammelbelegSplitterPaletten : MdeBuildSammelbelegSplitter,
        IMdeBuildEnginePaletten
    {
        #region Properties
        /// <summary>
        /// Getter/Setter für den Palettenmanager.
        /// </summary>
        public PalettenManager PalettenManager { get; set; }
        #endregion

        #region Initialize

        /// <summary>
        /// Initialize
        /// </summary>
        /// <param name="man">Der Mandant</param>
        /// <param name="belegjahr">Das Wirtschaftsjahr</param>
        /// <param name="mdeBeleg">Der MDE-Empfangene</param>
        /// <param name="errors">Die Objektliste mit den Errors</param>
        /// <param name="autoVerarbeiten">Flag</param>
        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);

            PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);
            // Must run after the pipeline is assigned, because it edits that list.
            RemovePrebuilder();
        }

        private void RemovePrebuilder()
        {
            // Only pack-type pallet-in-pallet handling removes a step.
            if (MdeBelegart.PalInPalWirkung != PalInPalWirkung.Verpacken)
                return;

            // Drops the online picking step from the pipeline; if it is absent, Find yields null
            // and Remove finds nothing to remove.
            var removePrebuilders = new List<IPreBuilder>()
            {
                PreBuilders.Find(p => p is OnlineKommissionierung)
            };
            removePrebuilders.ForEach(p => PreBuilders.Remove(p));
        }

        #endregion

        /// <summary>
        /// Schritt 2: Die Korrekturen in der Palette anlegen Ausführung.
        /// </summary>
        protected override void Prepared()
        {
            // Pallets are prepared with the batches and serial numbers collected while the
            // pipeline ran.
            PalettenManager.Prepare(ChargenToInsertIfNotExists.Values, SeriennummernToInsertIfNotExists.Values);
        }

        #region Ausführung
        /// <summary>
        /// Führt den Vorgang aus.
        /// </summary>
        protected override void Executing()
        {
            PalettenManager.SetBewegungsdatumKorrekturLagerbuchungen(VorbereiteterBeleg.Belegdatum.GetValueOrDefault());
            // Correction bookings are made before the base split, and the pallet manager runs
            // after it.
            PalettenManager.ExecuteKorrekturLagerbuchungen();

            base.Executing();

            PalettenManager.Execute();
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
    }
}
