// Stand-in for the Renlarex host type Renlarex.Core.SystemUtilities.SmtpClient: sends a mail with attachments over SMTP
// (System.Net.Mail), with or without TLS and login, as 019's ExportHelper calls it.
using System.Collections.Generic;
using System.Net;
using System.Net.Mail;

namespace Renlarex.Core.SystemUtilities
{
    public class SmtpClient
    {
        private readonly string _server, _user, _password;
        private readonly int _port;
        private readonly bool _useSsl, _useAuthentication;

        public SmtpClient(string server, int port, bool useSsl, bool useAuthentication, string user, string password, bool skipCertValidation)
        {
            _server = server; _port = port; _useSsl = useSsl; _useAuthentication = useAuthentication; _user = user; _password = password;
            SkipCertValidation = skipCertValidation;
        }

        /// <summary>Kept as given; the stand-in leaves certificate checking to the framework.</summary>
        public bool SkipCertValidation { get; }

        public void Send(string from, string to, string cc, string bcc, string subject, string body, bool isHtml, List<string> attachments)
        {
            using (var mail = new MailMessage { From = new MailAddress(from), Subject = subject, Body = body, IsBodyHtml = isHtml })
            using (var client = new System.Net.Mail.SmtpClient(_server, _port) { EnableSsl = _useSsl })
            {
                mail.To.Add(to.Replace(';', ','));
                if (!string.IsNullOrEmpty(cc)) mail.CC.Add(cc.Replace(';', ','));
                if (!string.IsNullOrEmpty(bcc)) mail.Bcc.Add(bcc.Replace(';', ','));
                if (attachments != null) foreach (var a in attachments) mail.Attachments.Add(new Attachment(a));
                if (_useAuthentication) client.Credentials = new NetworkCredential(_user, _password);
                client.Send(mail);
            }
        }
    }
}
