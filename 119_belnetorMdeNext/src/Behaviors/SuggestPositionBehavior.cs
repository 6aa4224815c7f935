/*
 * Plain settings object for one next-position suggestion: the start bin, the article and variant
 * to prefer, a target position ID, and flags that shape how the suggestion is made.
 */
using belnetor.Mde.Next.Data;

namespace belnetor.Mde.Next.Behaviors
{
    public class SuggestPositionBehavior
    {
        /// <summary>
        /// A value of 0 makes the suggestion continue from the last bin used in the document.
        /// </summary>
        public int LagerplatzIdStartPoint { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungId { get; set; }

        public long SollbelegMdeBelPosId { get; set; }

        public int MultiPosVorschlag { get; set; } = 0;

        public bool NewPositionNeeded { get; set; }

        public short AnzeigeVorschlagLagerplatzModus { get; set; } = 0;

        /// <summary>How the next suggestion is picked (skip the current one, picking only).</summary>
        public SuggestPositionType? SelectBehavior { get; set; }
    }

    public enum MultiPositionVorschlag
    {
        None = 0,
        SettedPositons = 1
    }
}
