/*
 * Pre-build check that stops the build when any position reference carries more than one pallet.
 */
using System;
using System.Linq;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.PreBuilders;

namespace belnetor.Sage100.Wawi.Mde
{
    public class PosRefPalettenSingleValidator : IPreBuilder
    {
        public void Process(MdeBuildBase mdeBuilder)
        {
            // References of all positions, including nested ones flattened into one sequence.
            var paletten = mdeBuilder.VorbereiteterBeleg.PositionenFlattern().SelectMany(p => p.Referenzen);
            foreach (var palette in paletten)
            {
                // No pallet or a single pallet passes; a second pallet aborts with a message
                // prefixed by the position index.
                if (palette.Paletten.Count > 1)
                {
                    throw new NotSupportedException(string.Format(Properties.Resources.MsgMdePositionPrefix, palette.Parent.PosIndex, Properties.Resources.ErrOnlyOnePaletteAllowed));
                }
            }
        }
    }
}
