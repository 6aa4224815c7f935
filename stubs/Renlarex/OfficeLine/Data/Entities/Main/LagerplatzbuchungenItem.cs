// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.LagerplatzbuchungenItem: a stock booking (row of ELBELORLagerplatzbuchungen).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerplatzbuchungenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BuchungsID { get; set; }
        public string Bewegungsart { get; set; }
        public int? HerkunftsLPKennung { get; set; }
        public int? ZielLPKennung { get; set; }
        public int HerkunftsLPKennungValue => HerkunftsLPKennung ?? 0;
        public int ZielLPKennungValue => ZielLPKennung ?? 0;
    }
}
