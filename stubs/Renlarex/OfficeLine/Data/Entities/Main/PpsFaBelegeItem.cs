// Stand-in for the Renlarex host: PpsFaBelegeItem (Renlarex.OfficeLine.Data.Entities.Main), a row of ELBELORPpsFaBelege
// (production order head), read by MainEntities.PpsFaBelege.GetItem(BelID, Mandant).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsFaBelegeItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Variante { get; set; }
    }
}
