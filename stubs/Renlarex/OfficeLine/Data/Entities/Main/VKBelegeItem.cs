// Stand-in for the Renlarex host: VKBelegeItem (Renlarex.OfficeLine.Data.Entities.Main), a row of KHKVKBelege.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegeItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string BelegkennzeichenValue { get; set; }
        public int LagerJobIDValue { get; set; }
    }
}
