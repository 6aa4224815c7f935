// Stand-in for the Renlarex host: a EK process, a row of KHKEKVorgaenge (Renlarex.OfficeLine.Data.Entities.Main.EKVorgaengeItem);
// the columns the code reads.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKVorgaengeItem
    {
        public short Mandant { get; set; }
        public int VorID { get; set; }
        public string Empfaenger { get; set; }
        public bool GGErfuellt { get; set; }
    }
}
