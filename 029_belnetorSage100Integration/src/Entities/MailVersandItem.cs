/*
 * Holds one mail record: recipients, sender, subject, body, attachment, send status and messages.
 * The constructors take Mandant and VerursacherName from the given Mandant and set ErstelltDatum
 * to the current local time. The longer constructor also sets SoftwareId and the Verursacher
 * fields. The parameterless constructor leaves every property at its default.
 */
using Renlarex.OfficeLine.Engine;
using belnetor.Shared.Data;
using System;

namespace belnetor.Sage100.Integration.Entities
{
    public class MailVersandItem
    {
        public MailVersandItem() { }

        public MailVersandItem(Mandant man, string mailTo, string mailFrom, string mailSubject, string mailBody) : this()
        {
            Mandant = man.Id;
            // man.Benutzer has to be set, because its Name is read here.
            VerursacherName = man.Benutzer.Name;
            // DateTime.Now gives local time, not UTC.
            ErstelltDatum = DateTime.Now;

            MailTo = mailTo;
            MailFrom = mailFrom;
            MailSubject = mailSubject;
            MailBody = mailBody;
        }

        public MailVersandItem(Mandant man, string mailTo, string mailFrom, string mailSubject, string mailBody,
                               int? softwareId, Int16? verursacherTyp, string verursacherBezeichnung) : this(man, mailTo, mailFrom, mailSubject, mailBody)
        {
            SoftwareId = softwareId;
            VerursacherTyp = verursacherTyp;
            VerursacherBezeichnung = verursacherBezeichnung;
        }

        /// <summary>
        /// The attribute maps Id to the column named ID.
        /// </summary>
        [SqlColumnNameProperty("ID")]
        public int Id { get; set; }
        public Int16 Mandant { get; set; }
        public Int32? SoftwareId { get; set; }
        public Int16? VerursacherTyp { get; set; }
        public string VerursacherBezeichnung { get; set; }
        public string VerursacherName { get; set; }
        public DateTime? ErstelltDatum { get; set; }
        public string MailTo { get; set; }
        public string MailToCc { get; set; }
        public string MailToBcc { get; set; }
        public string MailFrom { get; set; }
        public string MailSubject { get; set; }
        public string MailBody { get; set; }
        public string MailAtt { get; set; }
        /// <summary>
        /// No constructor sets the send status, so IstGesendet and IstFehlgeschlagen start false
        /// and GesendetDatum starts null.
        /// </summary>
        public bool IstGesendet { get; set; }
        public DateTime? GesendetDatum { get; set; }
        public bool IstFehlgeschlagen { get; set; }
        public string Meldungen { get; set; }
        public Byte[] Timestamp { get; set; }
    }
}
