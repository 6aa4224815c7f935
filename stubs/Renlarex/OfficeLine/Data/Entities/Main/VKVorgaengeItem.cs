// Stand-in for the Renlarex host: a VK process, a row of KHKVKVorgaenge (Renlarex.OfficeLine.Data.Entities.Main.VKVorgaengeItem);
// the columns the code reads.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKVorgaengeItem
    {
        public short Mandant { get; set; }
        public int VorID { get; set; }
        public string Empfaenger { get; set; }
        public bool GGErfuellt { get; set; }
    }
}
