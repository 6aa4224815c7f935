// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.VariantenAnzeigeTexteItem: the display texts
// of a variant (row of ELBELORVariantenAnzeigeTexte).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VariantenAnzeigeTexteItem : EntityItem
    {
        public short Mandant { get; set; }
        public int AuspraegungID { get; set; }
        public string AuspraegungText { get; set; }
        public string AuspraegungTextValue => AuspraegungText ?? string.Empty;
        public string Auspraegung1Text { get; set; }
        public string Auspraegung2Text { get; set; }
    }
}
