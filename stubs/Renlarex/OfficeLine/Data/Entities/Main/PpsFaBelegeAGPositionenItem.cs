// Stand-in for the Renlarex host: PpsFaBelegeAGPositionenItem (Renlarex.OfficeLine.Data.Entities.Main), a row of
// ELBELORPpsFaBelegeAGPositionen (operation position of a production order), read by MainEntities.PpsFaBelegeAGPositionen.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsFaBelegeAGPositionenItem
    {
        public int BelAGPosID { get; set; }
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public int BelPosID { get; set; }
        public string RessourceNummerAgValue { get; set; }
    }
}
