using System.Collections.Generic;
using System.Net;
using System.Net.Mail;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Integration;

public class MailVersandManager
{
    private ApplicationStateInfo _errors;

    public ApplicationStateInfo Errors
    {
        get => _errors;
        set => _errors = value;
    }

    public MailVersandManager() => _errors = new ApplicationStateInfo();

    public void SendSmtpEmail(string server, int port, string smtpUser, string smtpPasswort,
                              bool useSmtpOverTls, bool skipCertValidation, string from, string to, string toCc, string toBcc,
                              string subject, string body, List<string> attachments)
    {
        using var mail = new MailMessage(from, to)
        {
            // Specify the email body and type (HTML or Plain Text)
            Body = body, IsBodyHtml = true, Subject = subject
        };

        if (!string.IsNullOrWhiteSpace(toCc))
            mail.CC.Add(toCc);
        if (!string.IsNullOrWhiteSpace(toBcc))
            mail.Bcc.Add(toBcc);

        attachments.ForEach(p => mail.Attachments.Add(new Attachment(p)));

        SendSmtpEmailWithSmtpClient(server, port, smtpUser, smtpPasswort, useSmtpOverTls, skipCertValidation, mail);
    }

    public void SendSmtpEmailWithSmtpClient(string server, int port, string smtpUser, string smtpPasswort,
                                            bool useSmtpOverTls, bool skipCertValidation, MailMessage mailMessage)
    {
        var errors = new ApplicationStateInfo();
        try
        {
            var credentials = new SecureCredential(new NamePasswordCredential(smtpUser, smtpPasswort));

            // Create an SMTP client with the specified host name and port.
            using var client = new SmtpClient(server, port);

            // Create a network credentials with your SMTP user name and password.
            client.Credentials = new NetworkCredential(smtpUser, smtpPasswort);

            // Use Explicit SSL (TLS) => Connect, send EHLO, STARTTLS, then switch over
            if (useSmtpOverTls)
                client.EnableSsl = true;

            // Send the email.
            client.Send(mailMessage);
        }
        catch (SmtpException smtpEx)
        {
            _errors.Add(new ApplicationStateInfoItem(25020, smtpEx.Message,
                "SendSmtpEmailWithSmtpClient"));
        }
    }
}
