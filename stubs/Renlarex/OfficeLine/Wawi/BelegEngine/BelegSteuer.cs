// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegSteuer: a tax line of a document.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegSteuer
    {
        public decimal Basisbetrag { get; set; }
        public decimal Steuerbetrag { get; set; }
        public short Steuercode { get; set; }
        public decimal Umsatzsteuer { get; set; }
    }
}
