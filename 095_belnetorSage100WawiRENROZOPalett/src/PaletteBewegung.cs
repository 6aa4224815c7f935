/*
 * Carries one pallet movement: the pallet and position it refers to, its stock effect, the source
 * and target bin, and the booking or document objects it belongs to. It can also work out which
 * document the movement belongs to.
 */
using belnetor.RENROZO.Paletten;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public class PaletteBewegung
    {
        public ParameterBag GarritixProperties { get; internal set; } = new ParameterBag();

        public PaletteItem PaletteReference { get; set; }
        public PalPosReferenceItem PalPosRef { get; set; }
        public PalettePosItem PalPosResult { get; set; }
        public PalLagerwirkung LagerWirkung { get; set; }
        public int? QuellLagerplatz { get; set; }
        public int? ZielLagerplatz { get; set; }

        public LagerplatzBuchung Lagerbuchung { get; set; }
        public Rueckmeldung Rueckmeldung { get; set; }
        public BelegPosition BelegPosition { get; set; }
        public Beleg Beleg { get; set; }
        public BelegStueckliste BelegStueckliste { get; set; }

        public bool IsExtract { get; set; }

        /// <summary>
        /// return relevant Beleg from this Bewegung
        /// </summary>
        public Beleg GetAbfBeleg()
        {
            // Checks the most specific link first: a bill-of-materials line resolves two parent
            // levels up, then a position resolves to its parent, and otherwise the directly set
            // document is returned, which may be null.
            if (BelegStueckliste != null)
                return BelegStueckliste.Parent.Parent;
            else if (BelegPosition != null)
                return BelegPosition.Parent;
            else
                return Beleg;
        }
    }
}
