// Stand-in for the Renlarex host: a parts-list line of a sales document, a row of KHKVKBelegeStuecklisten (Renlarex.OfficeLine.Data.Entities.Main.VKBelegeStuecklistenItem).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegeStuecklistenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BelPosStID { get; set; }
        public int? BelID { get; set; }
        public int BelIDValue => BelID ?? 0;
        public int? VorPosStID { get; set; }
        public decimal? MengeFaktor { get; set; }
        public decimal MengeFaktorValue => MengeFaktor ?? 0m;
    }
}
