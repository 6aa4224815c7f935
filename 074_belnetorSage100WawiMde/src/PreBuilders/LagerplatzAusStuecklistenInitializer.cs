/*
 * Fills missing storage place and origin place ids on top-level positions of type Artikel or 3001
 * from their sub-positions. A zero LagerPlatzID, or a zero or null HerkunftsLPKennung, is replaced
 * by the first positive value found along the chain of first sub-positions.
 */
using System.Linq;

using Renlarex.OfficeLine.Engine;

using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Mde;

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    public class LagerplatzAusStuecklistenInitializer : IPreBuilder
    {
        public void Process(MdeBuildBase mdeBuilder)
        {
            foreach(MdeBelegPosition mdeBelegPos in mdeBuilder.VorbereiteterBeleg.Positionen.Where(p => p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001))
            {
                if (mdeBelegPos.LagerPlatzID == 0)
                    mdeBelegPos.LagerPlatzID = GetLagerPlatzId(mdeBelegPos);

                if (mdeBelegPos.HerkunftsLPKennung.GetValueOrDefault() == 0)
                    mdeBelegPos.HerkunftsLPKennung = GetHerkunftPlatzId(mdeBelegPos);
            }
        }

        private int GetLagerPlatzId(MdeBelegPosition pos)
        {
            if (!pos.SubPositionen.Any())
                return 0;

            // Only SubPositionen[0] is followed. For example, if the first sub has id 0 and its
            // own first sub has id 12, the result is 12. If the chain ends before a positive id, 0
            // is returned and the position keeps 0.
            return pos.SubPositionen[0].LagerPlatzID > 0 ? pos.SubPositionen[0].LagerPlatzID : GetLagerPlatzId(pos.SubPositionen[0]);
        }

        private int GetHerkunftPlatzId(MdeBelegPosition pos)
        {
            if (!pos.SubPositionen.Any())
                return 0;

            return pos.SubPositionen[0].HerkunftsLPKennung.GetValueOrDefault() > 0 ? pos.SubPositionen[0].HerkunftsLPKennung.GetValueOrDefault() : GetHerkunftPlatzId(pos.SubPositionen[0]);
        }
    }
}
