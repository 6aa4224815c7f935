// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.AdressenBelegartenKommunikationItem: how an address receives a kind of document by e-mail (row of ELBELORAdressenBelegartenKommunikation).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class AdressenBelegartenKommunikationItem
    {
        public int Adresse { get; set; }
        public int TypBelegart { get; set; }
        public short Mandant { get; set; }
        public bool StandardEMailAn { get; set; }
        public bool StandardEMailCc { get; set; }
        public bool StandardEMailBcc { get; set; }
        public string EMailAnValue { get; set; }
        public string EMailCcValue { get; set; }
        public string EMailBccValue { get; set; }
    }
}
