// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlag: a surcharge of a document.
// Only the members the project reads and writes; they hold what is set.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegZuschlag
    {
        public BelegZuschlag() { }
        public BelegZuschlag(Beleg beleg) { Beleg = beleg; }

        public Beleg Beleg { get; }

        public short Besteuerungsart { get; set; }
        public string Kontocode { get; set; } = string.Empty;
        public bool ReverseCharge { get; set; }
        public string Sachkonto { get; set; } = string.Empty;
        public int Sortierung { get; set; }
        public decimal StaffelWert { get; set; }
        public short SteuerPeriode { get; set; }
        public decimal Steuerbetrag { get; set; }
        public short Steuercode { get; set; }
        public string SteuercodeKennzeichen { get; set; } = string.Empty;
        public short SteuercodeOld { get; set; }
        public short Steuerklasse { get; set; }
        public bool VKGleichgewichtsstatistikBerechnet { get; set; }
        public bool VKIstSchlussrechnungGleichgewichtsstatistikErfuellt { get; set; }
        public short Zuschlagsart { get; set; }
        public decimal Zuschlagsbetrag { get; set; }
        public decimal ZuschlagsbetragIntern { get; set; }
    }
}
