/*
 * Sends queued e-mails for the current Mandant using SMTP settings read from the global database
 * connection. One SmtpClient sends every unsent item in turn. Each item is marked sent with a
 * timestamp, or marked failed with the exception message, and is then written back. Cancellation
 * is checked before each item.
 */
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Generated;
using System;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Threading;

namespace belnetor.GeplanteAufgaben.Shared
{
	[TaskHandlerArtibute(true, "Email", "E-Mail Versand")]
	public class EmailSenderJob : TaskHandlerWithDBLoggerBase
	{
		private TaskExecutionProgressReport progressReport = null;

		public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
		{
			Mandant mandant = _man as Mandant;
			// A client of any type other than Mandant aborts the job before any mail is loaded.
			if (mandant == null) throw new ArgumentNullException("Mandant");
			var mailSetting = SmtpConfigData.Get(ConnectionsManager.Instance.GlobalConnection.GetDbConnection());
			// Without stored SMTP settings the job ends with nothing sent and no progress
			// reported.
			if (mailSetting == null) return;


            SmtpClient smtp = new SmtpClient(mailSetting.Host)
            {
                Port = mailSetting.Port,
                Credentials = new NetworkCredential(mailSetting.User, mailSetting.Password),
                EnableSsl = mailSetting.EnableSsl,
            };



            var mailItems = MailVersandData.GetListUnversendet(mandant, false);

            progress.Report(new TaskExecutionProgressReport(_task, "Initialisiere Prozess E-Mail Versand...",
                mailItems.Count(), 0));
            // The client is disposed after the loop, also when cancellation breaks out early.
            using (smtp)
            {
            foreach (var item in mailItems)
			{
				if (token.IsCancellationRequested) break;
				try
				{					
                progress.Report(new TaskExecutionProgressReport(_task, "Initialisiere Prozess MDE-Belege verarbeiten...",
                 mailItems.Count(), 0));
                    // The subject is prefixed with the originator's label; for example, "Lager"
                    // and "Test" give "Lager: Test".
                    string mailSubject = item.VerursacherBezeichnung+ ": "+item.MailSubject;
                    string mailBody = item.MailBody + "; Verursacher: " + item.VerursacherName + " (E-Mail: " + item.MailFrom + ")";
                    smtp.Send(item.MailFrom, item.MailTo, mailSubject, mailBody.ToString());
                    item.IstGesendet = true;
                    item.GesendetDatum = DateTime.Now;
                }

                catch (Exception x)
				{
				   item.IstFehlgeschlagen = true;
					item.Meldungen = x.Message;
				}
				finally
				{
					// This runs after success and failure, so each attempted item's flags are
					// saved.
					MailVersandData.Update(mandant, item);
				}
			}
            }
		}
	}
}
