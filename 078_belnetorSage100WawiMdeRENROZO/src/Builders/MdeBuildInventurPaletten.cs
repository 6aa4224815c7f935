/*
 * Imports an inventory count from a scanner document while keeping track of the pallets counted on
 * each position. Initialize first runs the base setup, then switches to the pallet-aware
 * prebuilder pipeline and creates a PalettenManagerInventur from the prepared document. Adding
 * positions merges the scanned pallets into the pallet collection of the count position or of the
 * count document. If a scanned pallet already sits on an existing count position, its quantity is
 * subtracted there and the pallet is removed from that position, and the base replace/ignore step
 * is told not to subtract again. Executing runs the base booking first, then the pallet manager,
 * and then saves the inventory pallet state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.RENROZO.Seriennummern;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.Builders.Inventur;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
    /// <summary>
    ///     Represents a engine for mde inventory imports 
    /// </summary>
    public class MdeBuildInventurPaletten : MdeBuildInventur, IMdeBuildEnginePaletten
    {
        /// <summary>
        /// Created in Initialize, so every override below depends on Initialize having run first.
        /// </summary>
        private PalettenManagerInventur _palMgrInventur;

        public PalettenManager PalettenManager { get; set; }

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
            // Replaces the pipeline the base chose with the pallet pipeline for the same document
            // type.
            PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);

            // Reads the prepared document only after base.Initialize; a missing date or year falls
            // back to its default value through GetValueOrDefault.
            _palMgrInventur = new PalettenManagerInventur(man,
                VorbereiteterBeleg.MdeErfasser,
                VorbereiteterBeleg.Belegdatum.GetValueOrDefault(),
                VorbereiteterBeleg.Belegjahr.GetValueOrDefault(),
                _zaehllisteId,
                TrackingEventType.Inventur,
                VorbereiteterBeleg.MdeBelegkennzeichen,
                VorbereiteterBeleg.MdeBelID,
                VorbereiteterBeleg.MachineID);
        }

        /// <summary>
        /// Returns true when at least one pallet of the reference was found on an existing count
        /// position; an empty pallet list returns false at once.
        /// </summary>
        private bool ProcessMultiplePaletteErfassung(MdeBelegPositionReferenz posRef)
        {
            if (!posRef.Paletten.Any())
                return false;

            bool handled = false;
            // Only for inventory! 
            for (int i = posRef.Paletten.Count - 1; i >= 0; i--)
            {
                MdeBelegPositionReferenzPal refPal = posRef.Paletten[i];
                // The check looks only at refPal, so each pass gets the instruction for its own pallet.
                MdeInventurIgnoreReplaceInstruction instruction = CheckPaletteErfassung(refPal);

                // Null means this pallet is not counted on an existing position; it is skipped.
                if (instruction == null)
                    continue;

                // One matched pallet is enough for the whole reference to count as handled.
                handled = true;

                if (instruction.Ignore)
                {
                    // In the ignore case the pallet is dropped from the reference, and its
                    // quantity is reset so that it no longer includes that pallet.
                    posRef.Paletten.RemoveAt(i);
                    posRef.ResetMenge();
                }
                else
                {
                    // In the replace case the matched pallet line's quantity is subtracted from
                    // the existing count position, which leaves room for the new count.
                    MengenCalculator neuePosMenge = new MengenCalculator(posRef.Parent.ArtikelItem);
                    instruction.ReplaceIVPos.SubstructMenge(instruction.ReplaceMengePositionItem, neuePosMenge, false, true);

                    // The pallet is then removed from the old position's collection, keyed by
                    // Versandeinheit and Belegjahr, so that it is not held there any more; the
                    // Contains check keeps a missing key from failing.
                    PaletteItemCollection paletten = _palMgrInventur.GetPaletten(instruction.ReplaceIVPos);
                    string key = PaletteItem.GetCollectionKey(refPal.Versandeinheit, refPal.Belegjahr);

                    if (paletten.Contains(key))
                        paletten.Remove(key);
                }
            }
            return handled;
        }

        /// <summary>
        /// Finds the first existing count position that already holds this pallet line, matched by
        /// Versandeinheit, Belegjahr and StID, and returns a replace instruction for it; null if there is none.
        /// </summary>
        private MdeInventurIgnoreReplaceInstruction CheckPaletteErfassung(MdeBelegPositionReferenzPal refPal)
        {
                List<IVBelegePositionenItem> ivPosList = _palMgrInventur.GetInventurePositionenMitPalette(refPal.Versandeinheit, refPal.Belegjahr);

                foreach (var ivPos in ivPosList)
                {
                    PaletteItem pal = _palMgrInventur.GetPaletten(ivPos).FirstOrDefault(p => p.Versandeinheit == refPal.Versandeinheit && p.Belegjahr == refPal.Belegjahr);
                    if (pal == null)
                        continue;

                    PalettePosItem palettePos = pal.Positionen.FirstOrDefault(p => p.StID == refPal.StID);
                    if (palettePos == null)
                        continue;

                    MengePositionItem mengenPos = palettePos.ToMengePosition();

                    // Re-reads the position by count list and position number and, if that finds
                    // nothing, by article, variant and storage place. When both lookups fail, the
                    // loop moves on to the next candidate.
                    IVBelegePositionenItem ivPos2 = _invManager.GetPosition(Mandant, ivPos.ZaehllisteID, ivPos.Position);
                    if (ivPos2 == null)
                        ivPos2 = _invManager.GetPosition(Mandant, ivPos.ZaehllisteID, ivPos.ArtikelnummerValue, ivPos.AuspraegungIDValue, ivPos.PlatzID, false);

                    if (ivPos2 != null)
                        return new MdeInventurIgnoreReplaceInstruction { ReplaceIVPos = ivPos2, ReplaceMengePositionItem = mengenPos, Ignore = false };

                }
            return null;
        }

        protected override void ProcessReplaceIgnore(MdeBelegPositionReferenz posRef, bool substractMenge)
        {
            // The incoming flag is discarded. The base subtracts the quantity only when no pallet
            // was already handled here; for example, one matched pallet makes substractMenge
            // false.
            substractMenge = !ProcessMultiplePaletteErfassung(posRef);
            base.ProcessReplaceIgnore(posRef, substractMenge);
        }

        protected override IVBelegePositionenItem AddPositionArtikel(MdeBelegPositionReferenz posRef, MengenCalculator calc)
        {
            // The base creates the count position first, and pallet data is then attached to the
            // position it returns.
            IVBelegePositionenItem ivPos = base.AddPositionArtikel(posRef, calc);
            if (!posRef.Paletten.Any())
                return ivPos;

            // A reference with two or more pallets throws NotSupportedException, so only index 0
            // is ever used below.
            if (posRef.Paletten.Count > 1)
                throw new NotSupportedException("Only one Palette Allowed");

            PalettePosItem palettePos = posRef.Paletten[0].PalettePosition();

            // The pallet line takes the reference's quantity at the parent storage place, and the
            // pallet takes the same place.
            palettePos.SetMenge(posRef.ToMengePositionItem(posRef.Parent.LagerPlatzID));
            palettePos.ParentPalette.LagerplatzID = posRef.Parent.LagerPlatzID;

            // A clone of the parent pallet is merged into this position's collection, so the
            // scanned pallet object is not shared with it.
            _palMgrInventur.GetPaletten(ivPos).Merge(palettePos.Clone(true).ParentPalette, false);

            return ivPos;
        }

        protected override void AddPositionPalette(MdeBelegPosition pos)
        {
            base.AddPositionPalette(pos);

            // Each pallet of a pallet-type position is placed at the position's storage place and
            // merged into the collection kept for the count document, not for a single count
            // position.
            foreach (var referenz in pos.Referenzen)
            {
                foreach (var palMde in referenz.Paletten)
                {
                    PaletteItem pal = palMde.Palette();

                    pal.LagerplatzID = pos.LagerPlatzID;
                    _palMgrInventur.GetPaletten(_ivBeleg).Merge(pal.Clone(false), false);
                }
            }
        }

        protected override void SetLagerplatzInventurEmpty(IVBelegePositionenItem ivPosition)
        {
            base.SetLagerplatzInventurEmpty(ivPosition);
            // An emptied storage place also loses every pallet recorded on that position.
            _palMgrInventur.GetPaletten(ivPosition).Clear();
        }

        protected override void Executing()
        {
            // The base booking runs before the pallet manager executes, and SaveState runs last.
            base.Executing();
            PalettenManager.Execute();
            _palMgrInventur.SaveState();
        }

        protected override void Printing()
        {
            base.Printing();
            // Pallet printing follows the standard print of the document.
            PalettenPrintEngine.PalettenPrint(Mandant, this);
        }
    }
}
