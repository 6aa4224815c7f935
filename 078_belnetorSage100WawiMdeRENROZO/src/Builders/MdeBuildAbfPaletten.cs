/*
 * Adds pallet, load-carrier and collies handling to the MdeBuildAbf document builder. The
 * preparation hooks turn every pallet scanned on a line or bill-of-materials entry into a pallet
 * movement in the shared PalettenManager. Preparing registers parent pallets and load carriers.
 * Prepared finalises the manager and copies pallet user fields back onto the MDE positions.
 * Executing runs correction postings and pallet calculations before base.Executing, then the
 * manager, the load carriers, the pallet data and the collies. PalettenManager is a settable
 * property and must be assigned before these hooks run, because every one of them dereferences it.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Helpers;
using belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.Builders
{
    public class MdeBuildAbfPaletten : MdeBuildAbf, IMdeBuildEnginePaletten
    {
        public PalettenManager PalettenManager { get; set; }

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
            // Assigned after base.Initialize, so any pipeline set there is replaced by the pallet
            // pipeline chosen for this MdeBelegart.
            PreBuilders = PrebilderPipelineFactoryPaletten.GetPipeline(MdeBelegart);
        }

        /// <summary>
        /// For each pallet on the reference, the quantity is set for the parent's storage place and
        /// the movement is booked onto the line from HerkunftsLPKennung to LagerPlatzID. The last
        /// argument is true only when GescanntMitVersandeinheit has no value. The returned movement
        /// is stored on antok, where UpdatePalettenUserFields reads it later.
        /// </summary>
        protected override void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, BelegPosition belPos)
        {
            foreach (var antok in referenz.Paletten)
            {
                PalettePosItem paPos = antok.PalettePosition();
                paPos.SetMenge(referenz.ToMengePositionItem(referenz.Parent.LagerPlatzID));
                PaletteBewegung palBewegung = PalettenManager.AddPalPosReference2AbfBelegPosition(paPos.ToPalPosReference(), belPos,
                    referenz.Parent.HerkunftsLPKennung, referenz.Parent.LagerPlatzID,
                    !antok.GescanntMitVersandeinheit.HasValue);
                antok.SetPaletteBewegung(palBewegung);
                belPos.GARRITIXProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
                ColliesManager.AddCollies(Mandant, referenz, antok, belPos);
            }
        }

        /// <summary>
        /// Works like the line overload, but books onto a bill-of-materials entry, flags the
        /// entry's parent line and registers collies without the reference.
        /// </summary>
        protected override void PreparePosRefPaletten(MdeBelegPositionReferenz referenz, BelegStueckliste stck)
        {
            foreach (var antok in referenz.Paletten)
            {
                PalettePosItem paPos = antok.PalettePosition();
                paPos.SetMenge(referenz.ToMengePositionItem(referenz.Parent.LagerPlatzID));
                var palBewegung = PalettenManager.AddPalPosReference2AbfBelegPositionStueckliste(paPos.ToPalPosReference(), stck,
                    referenz.Parent.HerkunftsLPKennung, referenz.Parent.LagerPlatzID,
                    !antok.GescanntMitVersandeinheit.HasValue);
                antok.SetPaletteBewegung(palBewegung);
                stck.Parent.GARRITIXProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
                ColliesManager.AddCollies(Mandant, antok, stck);
            }
        }

        protected override void Preparing()
        {
            base.Preparing();

            // Only Vater positions are used here. Each pallet on their references is registered as
            // a parent pallet on the Abf document.
            foreach (MdeBelegPositionReferenzPal antok in VorbereiteterBeleg.PositionenFlattern().Where(p => p.PosType == MdePositionsType.Vater)
                         .SelectMany(p => p.Referenzen).SelectMany(r => r.Paletten))
            {
                PalettenManager.AddVaterPaletteReferenz2Beleg(antok.Palette(), _abfBeleg);
            }

            var ltMgr = LadungstraegerManager.GetFromBeleg(Mandant, _abfBeleg);
            AddLadungstraeger(ltMgr);
        }

        protected override void Prepared()
        {
            // Must run before UpdatePalettenUserFields, which prefers the movement results held by
            // the manager.
            PalettenManager.Prepare(ChargenToInsertIfNotExists.Values, SeriennummernToInsertIfNotExists.Values);
            PalettenHelper.UpdatePalettenUserFields(VorbereiteterBeleg, PalettenManager);
            // Attaches the manager to the document for the PalettenDataAbf calls made in
            // Executing.
            PalettenDataAbf.SetPalettenManager(_abfBeleg, PalettenManager);
        }

        protected override void Executing()
        {
            _abfBeleg.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
            // A missing Belegdatum dates the corrections with default(DateTime).
            PalettenManager.SetBewegungsdatumKorrekturLagerbuchungen(VorbereiteterBeleg.Belegdatum.GetValueOrDefault());
            PalettenManager.ExecuteKorrekturLagerbuchungen();
            // Weights and sequence numbers are calculated before base.Executing runs. The manager,
            // load carriers, pallet data upsert and collies follow after it.
            PalettenDataAbf.CalculateGewichte(Mandant, _abfBeleg);
            PalettenDataAbf.CalculateLfdNummerInAbfBeleg(Mandant, _abfBeleg);
            if (MdeBelegart.IstVersandVK) PalettenDataAbf.SetIstVersendet(Mandant, _abfBeleg);

            base.Executing();

            PalettenManager.Execute();

            var ltMgr = LadungstraegerManager.GetFromBeleg(Mandant, _abfBeleg);
            ltMgr.Execute();

            PalettenDataAbf.Upsert(Mandant, _abfBeleg);

            ColliesManager.Execute(Mandant, _abfBeleg);
        }

        protected override void Printing()
        {
            base.Printing();
            PalettenPrintEngine.PalettenPrint(Mandant, this, _abfBeleg);
        }

        /// <summary>
        /// Header load carriers with Verursacher None are skipped. For document types with negative
        /// Bestandswirkung, the causer is swapped: MdeBeleg becomes Lagerplatz, and any other value
        /// becomes MdeBeleg. Example: a carrier stored with Lagerplatz on a type with
        /// Bestandswirkung -1 is added as MdeBeleg. The swap is written back to the prepared
        /// document's object. A null Anzahl is passed as 0.
        /// </summary>
        private void AddLadungstraeger(LadungstraegerManager ltMgr)
        {
            foreach (MdeBelegLadungstraeger ldTr in VorbereiteterBeleg.Ladungstraeger)
            {
                if (ldTr.Verursacher == (short)LadungstraegerVerursacher.None) continue;

                if (MdeBelegart.Bestandswirkung < 0)
                {
                    if (ldTr.Verursacher == (short)LadungstraegerVerursacher.MdeBeleg)
                        ldTr.Verursacher = (short)LadungstraegerVerursacher.Lagerplatz;
                    else
                        ldTr.Verursacher = (short)LadungstraegerVerursacher.MdeBeleg;
                }
                ltMgr.AddLadungstraeger(ldTr.Ladungstraeger, Ladungstraegertyp.Allgemein, (LadungstraegerVerursacher)ldTr.Verursacher, ldTr.Anzahl.GetValueOrDefault());
            }

            // Position carriers from Artikel and Faktor positions are always added with causer
            // MdeBeleg and their own Typ. Entries with Anzahl of 0 or less are skipped.
            var verursacher = LadungstraegerVerursacher.MdeBeleg;
            foreach (var ltrsList in VorbereiteterBeleg.PositionenFlattern().Where(b => b.PosType == MdePositionsType.Artikel || b.PosType == MdePositionsType.Faktor).Select(b => b.Ladungstraegers))
            {
                foreach (MdeBelegPositionLadungstraeger ldTr in ltrsList)
                {
                    if (ldTr.Anzahl <= 0) continue;
                    ltMgr.AddLadungstraeger(ldTr.Ladungstraeger, (Ladungstraegertyp)ldTr.Typ, verursacher, ldTr.Anzahl);
                }
            }
        }
    }
}
