// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegStaffelrabatt: a scaled discount of a document.
// Only the members the project reads and writes; they hold what is set.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegStaffelrabatt
    {
        public BelegStaffelrabatt() { }
        public BelegStaffelrabatt(Beleg beleg) { Beleg = beleg; }

        public Beleg Beleg { get; }

        public decimal RabattProzent { get; set; }
        public short Rabattart { get; set; }
        public short Rabattbasis { get; set; }
        public decimal Rabattwert { get; set; }
        public int Sortierung { get; set; }
        public decimal StaffelWert { get; set; }
    }
}
