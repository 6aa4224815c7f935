// Stand-in for the Renlarex host type Renlarex.Core.SystemUtilities.EmailProvider: the mail the user's mail program
// (MAPI) opens for sending. Without a mail program the stand-in writes the mail as an .eml file into the folder named by
// the environment variable RENLAREX_MAIL_DIR (else <temp>/renlarex-mail) and answers true once it is written.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Mail;

namespace Renlarex.Core.SystemUtilities
{
    public class EmailProvider
    {
        public string To { get; set; }
        public string Subject { get; set; }
        public string Text { get; set; }
        public List<string> Attachments { get; } = new List<string>();
        public bool AllowEdit { get; set; }

        public bool Send()
        {
            var dir = Environment.GetEnvironmentVariable("RENLAREX_MAIL_DIR") ?? Path.Combine(Path.GetTempPath(), "renlarex-mail");
            Directory.CreateDirectory(dir);
            using (var mail = new MailMessage { From = new MailAddress(Environment.UserName + "@localhost"), Subject = Subject, Body = Text })
            using (var client = new System.Net.Mail.SmtpClient { DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, PickupDirectoryLocation = dir })
            {
                mail.To.Add((To ?? string.Empty).Replace(';', ','));
                foreach (var a in Attachments) mail.Attachments.Add(new Attachment(a));
                client.Send(mail);
            }
            return true;
        }
    }
}
