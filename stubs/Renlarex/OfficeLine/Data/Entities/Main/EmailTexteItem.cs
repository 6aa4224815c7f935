// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.EmailTexteItem: the e-mail text of a user, language and kind of document (row of ELBELOREmailTexte).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EmailTexteItem
    {
        public string Benutzer { get; set; }
        public string Sprache { get; set; }
        public int Belegart { get; set; }
        public short Mandant { get; set; }
        public string EMailBetreff { get; set; }
        public string EMailAnspracheValue { get; set; }
        public string EMailTextValue { get; set; }
        public string EMailTextHTMLValue { get; set; }
        public string EMailSignaturValue { get; set; }
        public string EMailSignaturHTMLValue { get; set; }
        public string EMailAnValue { get; set; }
        public string EMailCcValue { get; set; }
        public string EMailBccValue { get; set; }
    }
}
