// Stand-in for the Renlarex host: a tiered discount line of a document (Renlarex.OfficeLine.Wawi.BelegEngine.BelegStaffelrabatt).
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegStaffelrabatt
    {
        public BelegStaffelrabatt(Beleg parent) { Parent = parent; }

        public Beleg Parent { get; }
        public int Handle { get; set; }
        public string Rabattart { get; set; }
        public short Rabattbasis { get; set; }
        public decimal RabattProzent { get; set; }
        public decimal Rabattwert { get; set; }
        public decimal StaffelWert { get; set; }
        public short Sortierung { get; set; }
        public Beleg Beleg { get; }
    }
}
