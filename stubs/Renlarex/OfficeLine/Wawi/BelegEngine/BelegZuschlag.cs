// Stand-in for the Renlarex host: a surcharge line of a document (Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlag).
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegZuschlag
    {
        public BelegZuschlag(Beleg parent) { Parent = parent; }

        public Beleg Parent { get; }
        public int Handle { get; set; }
        public string Zuschlagsart { get; set; }
        public int VorgangspositionsHandle { get; set; }
        public string Kontocode { get; set; }
        public string Sachkonto { get; set; }
        public short Steuerklasse { get; set; }
        public int SteuerPeriode { get; set; }
        public short Besteuerungsart { get; set; }
        public bool ReverseCharge { get; set; }
        public short SteuercodeKennzeichen { get; set; }
        public short Steuercode { get; set; }
        public short SteuercodeOld { get; set; }
        public short Sortierung { get; set; }
        public decimal Zuschlagsbetrag { get; set; }
        public decimal ZuschlagsbetragIntern { get; set; }
        public bool IstSkontierfaehig { get; set; }
        public decimal VKGleichgewichtsstatistikBerechnet { get; set; }
        public bool VKIstSchlussrechnungGleichgewichtsstatistikErfuellt { get; set; }
        public Beleg Beleg { get; }
        public decimal StaffelWert { get; set; }
        public decimal Steuerbetrag { get; set; }

        /// <summary>Recalculates the surcharge after its amount changed: the internal amount follows it; the stand-in keeps the tax (015).</summary>
        public void Refresh(bool mitSteuer) => ZuschlagsbetragIntern = Zuschlagsbetrag;
    }
}
