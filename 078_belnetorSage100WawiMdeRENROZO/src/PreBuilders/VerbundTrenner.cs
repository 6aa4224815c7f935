/*
 * Separates pallet links for the Normal, Normal2Quittung and MasterPal positions of a prepared MDE
 * document, depending on the document type's PalInPalWirkung setting. Every resolved pallet of
 * these positions is passed to the pallet manager, and the builder must implement
 * IMdeBuildEnginePaletten.
 */
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    /// <summary>
    /// Trennt die Zielpaletten-Verbundbildung
    /// </summary>
    public class VerbundTrenner : IPreBuilder
    {

        /// <summary>
        /// Gross-Pos mit notwendigen Sub-Pos konstruieren aufgrund der Einstellung
        /// für MDE-Belegart:
        /// - Kein Masterbetrag
        /// - Zielpalette anlegen
        /// </summary>
        public void Process(MdeBuildBase mdeBuilder)
        {
            IMdeBuildEnginePaletten palBuilder = mdeBuilder as IMdeBuildEnginePaletten;

            if (palBuilder == null)
            {
                throw new System.ArgumentException(string.Format(belnetor.Sage100.Wawi.Mde.RENROZO.Properties.Resources.ErrorArgumentInterfaceNotImlemented, "IMdeBuildEnginePaletten"));
            }

            PalInPalWirkung? palInInvektiv = mdeBuilder.MdeBelegart.PalInPalWirkung;
            MdeBeleg beleg = mdeBuilder.VorbereiteterBeleg;
            Wawi.RENROZO.Paletten.PalettenManager palMgr = palBuilder.PalettenManager;

            // Without a pallet manager there is nothing to separate and the document is left as it
            // is.
            if (palMgr == null) return;


            for (int iii = beleg.Positionen.Count - 1; iii >= 0; iii--)
            {
                MdeBelegPosition mde = beleg.Positionen[iii];

                // Positions of any other type are skipped.
                if (mde.PosType != MdePositionsType.Normal
                    && mde.PosType != MdePositionsType.Normal2Quittung
                    && mde.PosType != MdePositionsType.MasterPal
                )
                {
                    continue;
                }

                // Pallet entries whose pallet is not resolved are skipped, across all references
                // of the position.
                foreach (MdeBelegPositionReferenzPal posPal in mde.Referenzen.SelectMany(r => r.Paletten).Where(p => p.Palette() != null))
                {
                    // PalInPalTrennen detaches the pallets placed inside this pallet, Trennung
                    // detaches this pallet from its parent; any other setting, including null,
                    // changes nothing.
                    if (palInInvektiv == PalInPalWirkung.PalInPalTrennen)
                    {
                        palMgr.RemoveChildPaletten(posPal.Palette());
                    }
                    else if (palInInvektiv == PalInPalWirkung.Trennung)
                    {
                        palMgr.RemovePaletteFromVater(posPal.Palette());
                    }
                }
            }
        }
    }
}
