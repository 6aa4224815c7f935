/*
 * Attaches palette data to MDE document references and derives palette sets from them. The
 * palette, the palette position and the palette movement are stored as named parameters on a
 * reference palette entry. The setters also copy user-defined fields from the master records
 * loaded through the PalettenManager. CreateReferenzenWithPalette creates one new palette per
 * quantity and returns cloned references bound to it. GetArtikelPalettenInProcess builds in-stock
 * copies of the palettes a document touches, and UpdateResultPaletten re-points entries whose
 * movement produced a palette with another Versandeinheit.
 */
using belnetor.Mde;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.RENROZO
{
    public static class MdeBelegObjectsExtensions
    {
        /// <summary>
        /// The movement is stored under its type name as the parameter key, so the getter and the
        /// setter read and write the same slot.
        /// </summary>
        public static PaletteBewegung GetPaletteBewegung(this MdeBelegPositionReferenzPal mdePal) =>
            mdePal.GetParameter<PaletteBewegung>(nameof(PaletteBewegung));
        public static void SetPaletteBewegung(this MdeBelegPositionReferenzPal mdePal, PaletteBewegung bewegung) =>
            mdePal.SetParameter(nameof(PaletteBewegung), bewegung);

        /// <summary>
        /// Palette and PalettePosition read the parameters that SetPalette and SetPalettePosition
        /// write under the keys RealPalette and RealPalettePos.
        /// </summary>
        public static PaletteItem Palette(this MdeBelegPositionReferenzPal refPal) =>
            refPal.GetParameter<PaletteItem>("RealPalette");
        public static PalettePosItem PalettePosition(this MdeBelegPositionReferenzPal refPal) =>
            refPal.GetParameter<PalettePosItem>("RealPalettePos");

        public static void SetPalette(this MdeBelegPositionReferenzPal refPal, PaletteItem palette, PalettenManager palMgr)
        {
            // The parameter is stored before the early returns, so a null palette or a missing
            // manager still replaces the previous value; only the user-field copy is skipped.
            refPal.SetParameter("RealPalette", palette);

            if (palMgr == null) return;
            if (palette == null) return;

            // The master record is looked up by Versandeinheit and Belegjahr, and its user-defined
            // fields are written onto the reference palette entry.
            var palStamm = palMgr.GetPaletteStamm(palette.Versandeinheit, palette.Belegjahr);
            refPal.UserDefinedFields.Overwrite(palStamm.UserDefinedFields);
        }

        public static void SetPalette(this MdeBelegPosition pos, PaletteItem pal, PalettenManager palMgr)
        {
            if (pos.PosType != MdePositionsType.Palette) throw new NotSupportedException("Allowed only for PositionTyp Palette");

            // Reuses the first reference and its first palette entry and creates either one when
            // it is absent, with zero keys for a new palette entry, so repeated calls update one
            // entry instead of adding more.
            var mdeRef = pos.Referenzen.Any() ? pos.Referenzen[0] : pos.AddReferenz();
            var mdePal = mdeRef.Paletten.Any() ? mdeRef.Paletten[0] : mdeRef.AddPalette(0, 0, 0);
            mdePal.SetPalette(pal, palMgr);
        }
        public static void SetPalettePosition(this MdeBelegPositionReferenzPal refPal, PalettePosItem palPos, PalettenManager palMgr)
        {
            refPal.SetParameter("RealPalettePos", palPos);
            // Setting the position also sets its parent palette, so the palette user fields are
            // copied first and the position master fields are applied after them; a null position
            // clears both parameters.
            refPal.SetPalette(palPos?.ParentPalette, palMgr);
            if (palMgr == null) return;
            if (palPos == null) return;
            var palPosStamm = palMgr.GetPalettePosStamm(palPos.Versandeinheit, palPos.Belegjahr, palPos.StID);
            refPal.UserDefinedFields.Overwrite(palPosStamm.UserDefinedFields);
        }

        public static PaletteItemCollection GetArtikelPalettenInProcess(this MdeBeleg mdeBeleg, PalettenManager palMgr)
        {
            var returnColl = new PaletteItemCollection();

            foreach (var mdeRef in mdeBeleg.PositionenFlattern().SelectMany(p=>p.Referenzen))
            {
                foreach (var mdePal in mdeRef.Paletten)
                {
                    var palette = palMgr.GetPalette(mdePal.Versandeinheit, mdePal.Belegjahr);

                    // Entries without a palette position id add nothing to the result.
                    if (mdePal.StID == 0) continue;

                    // A clone of the palette gets a clone of the matching position, holding the
                    // current reference's quantity at the palette's storage place (or 0 when it
                    // has none); an StID that is not found on the palette throws
                    // ArgumentException.
                    var inProcessPal = palette.Clone(false);

                    var inProcessPalPos = palette.Positionen.FirstOrDefault(pp => pp.StID == mdePal.StID) ??
                                          throw new ArgumentException($"Palette {palette.CollectionKey}. Failed to initialize StId {mdePal.StID}");

                    var inProcessPalPosClone = inProcessPalPos.Clone(false);
                    inProcessPalPosClone.SetMenge(mdeRef.ToMengePositionItem(inProcessPal.LagerplatzID ?? 0));

                    // The copy is marked as in stock whatever the stored palette says, then merged
                    // into the result collection.
                    if (!palette.IstInBestand) inProcessPal.IstInBestand = true;
                    inProcessPal.Positionen.Add(inProcessPalPosClone);

                    returnColl.Merge(inProcessPal, false);
                }
            }

            return returnColl;
        }

        public static List<MdeBelegPositionReferenz> CreateReferenzenWithPalette(this MdeBelegPositionReferenz mdePosRef, MdeBuildBase builder, PalettenManager palMgr, List<MengePositionItem> mengen, string lt, decimal taragewicht, short bestandswirkung)
        {
            var refColl = new List<MdeBelegPositionReferenz>();
            // Tare weight is split evenly over the quantities: 30 over three quantities gives 10
            // per palette; with no quantities it stays 0 and the loop never runs.
            var artikelTaraGewicht = mengen.Any() ? taragewicht / mengen.Count : 0;

            foreach (var menge in mengen)
            {
                var chargen = new ChargePositionItemCollection();
                // Erstellt eine flache Kopie (ohne tiefer liegende Referenzen)
                menge.Chargen.ToList().ForEach(c => chargen.Add(new ChargePositionItem() { Charge = c.Charge }));
                // Integer division of the document date's period number by 1000 keeps all but its
                // last three digits; a date without a period yields 0.
                var verfallsBelId = (short)(builder.Mandant.PeriodenManager.Perioden.Date2Periode(builder.VorbereiteterBeleg.Belegdatum.GetValueOrDefault().Date).GetValueOrDefault() / 1000);
                // Each quantity gets its own new palette, created on the mandant's current
                // connection and transaction with that quantity's storage place, charges and
                // serial numbers.
                var pal = palMgr.CreatePalette(builder.Mandant.MainDevice.RealConnection(), builder.Mandant.MainDevice.RealTransaction(), builder.Mandant.Id, builder.VorbereiteterBeleg.Belegdatum.GetValueOrDefault(),
                    mdePosRef.Parent.ArtikelItem, mdePosRef.Parent.AuspraegungID, new MengePositionItem { LagerPlatzId = menge.LagerPlatzId, Chargen = chargen, Seriennummern =menge.Seriennummern }, 0, verfallsBelId, null, 0, lt);

                var palStamm = palMgr.GetPaletteStamm(pal.Versandeinheit, pal.Belegjahr);

                // For a document type without positive stock effect, the first master position
                // takes the full quantity and the palette is marked as in stock.
                if (bestandswirkung <= 0)
                {
                    palStamm.Positionen[0].SetMenge(menge);
                    palStamm.IstInBestand = true;
                }
                if (builder is IMdeBuildEnginePps) palStamm.ProdAuftragNr = mdePosRef.ReferenzBelID;

                // Für das Löschen der Paletten wird bereits eine ProdAuftragNr benötigt. Eigentlich waere das erst beim Start relevant, aber ...
                if (builder.MdeBelegart.Bestandswirkung > 0 && palStamm.ProdAuftragNr.GetValueOrDefault() == 0 && mdePosRef.Parent.Parent.FaBelID.GetValueOrDefault() > 0)
                    palStamm.ProdAuftragNr = mdePosRef.Parent.Parent.FaBelID.GetValueOrDefault();

                // ProdAuftragNr must be settled before this point, because the load-carrier
                // initialisation below receives it as an argument.
                PaletteDataFunctions.InitFreigabeStatus(builder.Mandant.MainDevice.RealConnection(), builder.Mandant.MainDevice.RealTransaction(), builder.Mandant.Id, palMgr.MitarbeiterNummer, palStamm, builder.ChargenToInsertIfNotExists.Values.ToList(), builder.SeriennummernToInsertIfNotExists.Values.ToList());
                PaletteDataFunctions.InitLadungstraegerCyreren(builder.Mandant.MainDevice.RealConnection(), builder.Mandant.MainDevice.RealTransaction(), builder.Mandant.Id, palStamm.ProdAuftragNr.GetValueOrDefault(), palStamm);
                Helpers.PalettenHelper.SetPalStammDetails(mdePosRef.Parent, palMgr, palStamm);

                // Taragewicht nicht vergessen - Referenzen hintereinander abarbeiten. So bleiben die Paletten verschiedener Artikel beisammen
                if (artikelTaraGewicht > 0) palStamm.SetTaraGewicht(artikelTaraGewicht);

                // Each result is a copy of the source reference that holds this quantity and one
                // palette entry for the new palette's first position, with every colli re-targeted
                // to that same palette position.
                var refPalMde = mdePosRef.Clone(null);
                refPalMde.SetMenge(menge);
                refPalMde.AddPalette(pal.Versandeinheit, pal.Belegjahr, pal.Positionen[0].StID).SetPalettePosition(pal.Positionen[0], palMgr);
                refPalMde.Collis.ForEach(b =>
                {
                    b.Versandeinheit = pal.Versandeinheit;
                    b.Belegjahr = pal.Belegjahr;
                    b.StID = pal.Positionen[0].StID;
                });

                refColl.Add(refPalMde);
            }

            return refColl;
        }

        public static List<MdeBelegPositionReferenzPal> UpdateResultPaletten(this MdeBeleg beleg, PalettenManager palMgr)
        {
            var returnList = new List<MdeBelegPositionReferenzPal>();
            foreach (var refMde in beleg.PositionenFlattern().SelectMany(p => p.Referenzen))
            {
                foreach (var refPalMde in refMde.Paletten)
                {
                    // Entries without a movement are skipped, as are those whose result and
                    // reference positions share a Versandeinheit (including both being null); the
                    // rest are pointed at the result position and returned.
                    var palBewegung = refPalMde.GetPaletteBewegung();
                    if (palBewegung == null) continue;
                    if (palBewegung.PalPosResult?.Versandeinheit == palBewegung.PalPosRef?.Versandeinheit) continue;
                    refPalMde.SetPalettePosition(palBewegung.PalPosResult, palMgr);
                    returnList.Add(refPalMde);
                }
            }
            return returnList;
        }

    }
}
