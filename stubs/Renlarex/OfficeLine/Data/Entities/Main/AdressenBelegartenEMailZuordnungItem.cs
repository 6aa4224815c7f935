// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.AdressenBelegartenEMailZuordnungItem: a contact receiving a kind of document of an address by e-mail (row of ELBELORAdressenBelegartenEMailZuordnung).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class AdressenBelegartenEMailZuordnungItem : EntityItem
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public int Adresse { get; set; }
        public int TypBelegart { get; set; }
        public int Ansprechpartner { get; set; }
        public bool EMailAn { get; set; }
        public bool EMailCc { get; set; }
        public bool EMailBcc { get; set; }
    }
}
