// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.AnsprechpartnerItem: a contact person of an address (row of ELBELORAnsprechpartner).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class AnsprechpartnerItem
    {
        public int Nummer { get; set; }
        public short Mandant { get; set; }
        public int Adresse { get; set; }
        public string Anrede { get; set; }
        public string Vorname { get; set; }
        public string Nachname { get; set; }
        public string Briefanrede { get; set; }
        public string EMailValue { get; set; }
        public string AnsprechpartnerValue => ((Vorname ?? "") + " " + (Nachname ?? "")).Trim();
    }
}
