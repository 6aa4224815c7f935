using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Mde;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    /// <summary>
    ///     An der Referenzposition kann noch keine Bezugsart angegeben werden (-> BuildGenericReferenz)
    ///     Das Setzen wird hier gemacht.
    /// </summary>
    public class ZielFaPositionInitializer : IPreBuilder
    {
        /// <summary>
        /// Zielbeleg der Fa von der Ref unterscheiden
        /// </summary>
        /// <param name="mdeBuilder">Containerklasse</param>
        public void Process(MdeBuildBase mdeBuilder)
        {
            // Only item lines, nested ones included, get a target document.
            foreach (var referenz in mdeBuilder.VorbereiteterBeleg.PositionenFlattern()
                .Where(p => p.PosType == MdePositionsType.Artikel || (int)p.PosType == 3001)
                .SelectMany(p => p.Referenzen))
            {
                // A reference without a positive target document id, null included, is sent to the
                // production order document; set ids are kept.
                if ((referenz.ReferenzBelID ?? 0) <= 0)
                    referenz.ReferenzBelID = mdeBuilder.VorbereiteterBeleg.FaBelID;
            }
        }
    }
}
