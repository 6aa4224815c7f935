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
        // the same columns under the names with "Value" (read by EntityTable from the column without it)
        public string ArtikelnummerValue { get; set; }
        public int AuspraegungIDValue { get; set; }
        public string VarianteValue { get; set; }
        public string ZusatztextValue { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Matchcode { get; set; }
        public bool IstBeendet { get; set; }
    }
}
