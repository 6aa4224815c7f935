/*
 * Splits pallet positions when a stock withdrawal takes only part of them. For each LagerOut or
 * type-3001 position in the flattened prepared document, the single pallet reference's base
 * quantity is compared with its pallet position, and a smaller withdrawal goes to the pallet
 * manager's SplitPalette. The reference is then repointed to the split result.
 */
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Builders;
using belnetor.Sage100.Wawi.Mde.RENROZO.Properties;

namespace belnetor.Sage100.Wawi.Mde.RENROZO.PreBuilders
{
    public class PalettenSplitter : IPreBuilder
    {
        public void Process(MdeBuildBase mdeBuilder)
        {
            IMdeBuildEnginePaletten mdeEngine = mdeBuilder as IMdeBuildEnginePaletten;
            if (mdeEngine == null) throw new System.ArgumentException(string.Format(Resources.ErrorArgumentInterfaceNotImlemented, "IMdeBuildEnginePaletten"));

            var  palMgr = mdeEngine.PalettenManager;
            // Without a pallet manager there is nothing to split, so the whole step is skipped.
            if(palMgr==null) return;

            foreach (MdeBelegPositionReferenz refPal in mdeEngine.VorbereiteterBeleg.PositionenFlattern()
                                                                 .Where(p => p.PosType == MdePositionsType.LagerOut ||
                                                                             (int) p.PosType == 3001)
                                                                 .SelectMany(p => p.Referenzen))
            {
                // References without pallets carry no pallet quantity to split.
                if (!refPal.Paletten.Any()) continue;

                //split noch nicht für mehr als eine Palette unterstützt
                if(refPal.Paletten.Count > 1)
                    throw new System.NotSupportedException($"MdePos {refPal.Parent.PosIndex}: {Resources.ErrorMultiPalInPosRefSupported}");
  
                var refPalItem = refPal.Paletten[0];
                // Example: withdrawing 30 from a position holding 100 triggers a split, while
                // withdrawing 100 or more leaves the position whole.
                var palPos = refPalItem.PalettePosition();

                //Split nur wenn weniger Menge entnommen wird als enthalten
                if(refPal.MengeBasis >= palPos.MengeBasis) continue;

                //Aufteilen der Palette nach entnommener Menge
                var palpos_result = palMgr.SplitPalette(palPos, refPal.ToMengePositionItem(palPos.ParentPalette.LagerplatzID.GetValueOrDefault()));
                // From here on, the reference points at the position returned by the split instead
                // of the original one.
                refPalItem.SetPalettePosition(palpos_result, palMgr);
            }
        }
    }
}
