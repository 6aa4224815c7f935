// Stand-in for the Renlarex host type Renlarex.Shared.RealTimeData.Common.EMail.EMailInformationenDialog: the e-mail
// settings of a print document (text, subject, recipient, salutation, SMTP account) that the print dialog sends with.
namespace Renlarex.Shared.RealTimeData.Common.EMail
{
    public class EMailInformationenDialog
    {
        public int Belegart { get; set; }
        public string EMailText { get; set; }
        public string EMailBetreff { get; set; }
        public string EMailAdresseEmpfaenger { get; set; }
        public int AdresseAuswahl { get; set; }
        public string Anrede { get; set; }
        public string SMTPClientId { get; set; }
        public int SMTPAuthentifizierung { get; set; }
        public int SMTPPort { get; set; }
        public string SMTPRedirectUri { get; set; }
        public string SMTPServer { get; set; }
        public string SMTPTenantId { get; set; }
    }
}
