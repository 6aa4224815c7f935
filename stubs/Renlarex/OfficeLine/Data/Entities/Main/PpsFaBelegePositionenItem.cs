// Stand-in for the Renlarex host: PpsFaBelegePositionenItem (Renlarex.OfficeLine.Data.Entities.Main), a row of
// ELBELORPpsFaBelegePositionen (production order position), read by MainEntities.PpsFaBelegePositionen.GetItem(BelPosID, BelID, Mandant).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsFaBelegePositionenItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public int BelPosID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string RessourcenummerAPValue { get; set; }
            // quantities the availability check (101) reads
        public decimal? Fertigungmenge { get; set; }
        public decimal? Istmenge { get; set; }
        public decimal FertigungmengeValue => Fertigungmenge ?? 0m;
        public decimal IstmengeValue => Istmenge ?? 0m;
}
}
