// Stand-in for the Renlarex host: a sales process line, a row of ELBELORVKVorgaengePositionen
// (Renlarex.OfficeLine.Data.Entities.Main.VKVorgaengePositionenItem).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKVorgaengePositionenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int? VorID { get; set; }
        public int VorPosID { get; set; }
        public string Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        public decimal? GGBestellt { get; set; }
        public decimal? GGGeliefert { get; set; }
            public decimal GGBestelltValue => GGBestellt ?? 0m;
        public decimal GGGeliefertValue => GGGeliefert ?? 0m;
}
}
