/*
 * Flips the sign of every quantity in a prepared document when the document's MDE marker calls for
 * negation for the current tenant. Process runs the MdeBelegartHelper check first, then picks
 * positions of type Artikel or integer type value 3001 with nonzero Menge. The Negate overloads
 * form a chain: position, then reference, then pallet, each multiplying its amounts by -1 and
 * passing its children on. Calling Process twice on the same document restores the original signs.
 */
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Builders;
using belnetor.Sage100.Wawi.Mde.Helpers;
// ReSharper disable InconsistentNaming

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    /// <summary>
    ///     Diese Klasse behandelt den Fall mit dem negativen Korrekturmengen bei der Inventur
    /// </summary>
    public class NegatePositionen : IPreBuilder
    {
        /// <summary>
        ///     Invertierung der Mengen bei VA bzw. KA-Rechnung (Inventur)
        /// </summary>
        /// <param name="mdeBuilder"></param>
        public void Process(MdeBuildBase mdeBuilder)
        {
            // If the helper does not report negation for this tenant and marker, nothing is
            // changed; positions with Menge 0 are skipped because their sign makes no difference.
            if (!MdeBelegartHelper.IsNegatePositionen(mdeBuilder.Mandant, mdeBuilder.VorbereiteterBeleg.MdeBelegkennzeichen))
                return;

            // obejkte wo die werte negative sein können
            foreach (var mdePos in mdeBuilder.VorbereiteterBeleg.Positionen
                .Where(p => (p.PosType == MdePositionsType.Artikel || (int) p.PosType == 3001) && p.Menge != 0))
                Negate(mdePos);
        }

        /// <summary>
        /// Position level: Menge 5 and MengeBasis 10 become -5 and -10, and then every reference of
        /// the position is negated the same way.
        /// </summary>
        private static void Negate(MdeBelegPosition mdePos)
        {
            int faktor = -1;
            mdePos.Menge = mdePos.Menge * faktor;
            mdePos.MengeBasis = mdePos.MengeBasis * faktor;
            foreach (MdeBelegPositionReferenz mdeRef in mdePos.Referenzen)
                Negate(mdeRef);
        }

        /// <summary>
        /// Reference level also flips the Menge of each batch and colli, which have no MengeBasis
        /// here, and hands each pallet to the last overload.
        /// </summary>
        private static void Negate(MdeBelegPositionReferenz posRef)
        {
            int faktor = -1;
            posRef.Menge = posRef.Menge * faktor;
            posRef.MengeBasis = posRef.MengeBasis * faktor;
            foreach (var ch in posRef.Chargen)
                ch.Menge = ch.Menge * faktor;
            foreach (var colli in posRef.Collis)
                colli.Menge = colli.Menge * faktor;
            foreach (var pal in posRef.Paletten)
                Negate(pal);
        }

        /// <summary>
        /// Pallet level ends the recursion by inverting its own amounts and those of its collis.
        /// </summary>
        private static void Negate(MdeBelegPositionReferenzPal refPal)
        {
            int faktor = -1;
            refPal.Menge = refPal.Menge * faktor;
            refPal.MengeBasis = refPal.MengeBasis * faktor;
            foreach (var colli in refPal.Collies)
                colli.Menge = colli.Menge * faktor;
        }
    }
}
