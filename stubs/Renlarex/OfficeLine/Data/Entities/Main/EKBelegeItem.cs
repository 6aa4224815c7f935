// Stand-in for the Renlarex host: EKBelegeItem (Renlarex.OfficeLine.Data.Entities.Main), a row of KHKEKBelege.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegeItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string BelegkennzeichenValue { get; set; }
        public int LagerJobIDValue { get; set; }
    }
}
